#!/usr/bin/env bash
# Installs what a fresh machine lacks (Mono, PostgreSQL, OpenSSH) and starts, on 127.0.0.1 only:
# PostgreSQL with src/Detail.sql, the SQL Server stand-in (stubs/TdsServer) and sshd for SFTP.
set -euo pipefail
cd "$(dirname "$0")/.."
need=""
for p in mono-devel libmono-system-data-linq4.0-cil libmono-system-transactions4.0-cil libmono-i18n4.0-all openssh-server postgresql; do
    dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
