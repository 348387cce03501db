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

run=/tmp/dataops
[ -f $run/sshd.pid ] && kill "$(cat $run/sshd.pid)" 2>/dev/null || true
[ -f $run/tds.pid ] && kill "$(cat $run/tds.pid)" 2>/dev/null || true
[ -d $run/pg ] && su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D $run/pg -m immediate stop" >/dev/null 2>&1 || true
rm -rf $run && mkdir -p $run && chmod 755 $run

wait_port() {
    for _ in $(seq 1 60); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 1; done
    echo "port $1 not open" >&2; return 1
}

# PostgreSQL: database detail on 127.0.0.1:54330, with the schema of src/Detail.sql
install -d -o postgres $run/pg
su postgres -c "/usr/lib/postgresql/15/bin/initdb -D $run/pg -A trust -U postgres" >/dev/null
su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D $run/pg -l $run/pg/pg.log -o '-p 54330 -h 127.0.0.1 -k $run/pg' start" >/dev/null
wait_port 54330
psql -h 127.0.0.1 -p 54330 -U postgres -qc "CREATE DATABASE detail"
psql -h 127.0.0.1 -p 54330 -U postgres -d detail -q -v ON_ERROR_STOP=1 -f src/Detail.sql

# SQL Server stand-in on 127.0.0.1:14330
dotnet build stubs/TdsServer -v q -nologo >/dev/null
nohup dotnet stubs/TdsServer/bin/Debug/net10.0/TdsServer.dll 14330 "Host=127.0.0.1;Port=54330;Username=postgres;Database=detail" >$run/tds.log 2>&1 &
echo $! >$run/tds.pid
wait_port 14330

# SFTP: sshd on 127.0.0.1:2222, user brironex (password brironex), depot folders under /srv/brironex,
# its host key in $run/ssh/known_hosts for the clients
id brironex >/dev/null 2>&1 || useradd -m brironex
echo "brironex:brironex" | chpasswd
for d in B2B/Archives B2B/Erreurs B2C/Archives B2C/Erreurs Logs/Success; do mkdir -p /srv/brironex/$d; done
chown -R brironex /srv/brironex
mkdir -p /run/sshd $run/ssh
ssh-keygen -q -t ed25519 -N "" -f $run/ssh/host_key
echo "[127.0.0.1]:2222 $(cut -d" " -f1,2 $run/ssh/host_key.pub)" >$run/ssh/known_hosts
cat >$run/ssh/sshd_config <<CONF
ListenAddress 127.0.0.1
Port 2222
HostKey $run/ssh/host_key
PidFile $run/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
AllowUsers brironex
Subsystem sftp internal-sftp
CONF
/usr/sbin/sshd -f $run/ssh/sshd_config
wait_port 2222
echo "servers up: PostgreSQL 54330, SQL Server stand-in 14330, SFTP 2222"
