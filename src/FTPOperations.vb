Imports EnterpriseDT.Net.Ftp
Imports System.IO

Public Class FTPOperations

    Public Shared Function Upload(ByVal fullFileName As String,
                                  ByVal FTPDir As String,
                                  ByRef result As String) As Boolean

        ' Wraps the single path in a one-element list so that single and batch uploads share one
        ' connection, the same checks and the same logging.
        Return Upload(New List(Of String) From {fullFileName}, FTPDir, result)

    End Function

    Public Shared Function Upload(ByVal fileList As List(Of String),
                                  ByVal FTPDir As String,
                                  ByRef result As String) As Boolean

        Using conn As New SecureFTPConnection

            conn.LicenseOwner = "YOUR_LICENSE_OWNER"
            conn.LicenseKey = "YOUR_LICENSE_KEY"
            conn.Protocol = FileTransferProtocol.SFTP
            conn.ServerValidation = SecureFTPServerValidationType.Automatic
            ' Server validation checks the host key against the known-hosts file named in the
            ' configuration, and every method repeats this setup.
            conn.KnownHosts.KnownHostsFile = def.gConfig.FTPKnownHostsFile
            conn.ServerAddress = def.gConfig.FTPServer
            conn.ServerPort = def.gConfig.FTPPort
            conn.UserName = def.gConfig.FTPUser
            conn.Password = def.gConfig.FTPPassword
            conn.Timeout = 5000

            ' Declared outside the Try so the Catch can name the file being processed, and it
            ' stays empty if Connect itself fails.
            Dim filename As String = ""

            Try
                conn.Connect()

                For Each fullFileName As String In fileList

                    filename = Path.GetFileName(fullFileName)

                    ' A missing local file ends the whole batch: earlier files stay uploaded and
                    ' logged as OK, later files are not attempted, and the method returns False.
                    If Not File.Exists(fullFileName) Then
                        Throw New FileNotFoundException(String.Format("File {0} does not exist", fullFileName))
                    End If
                    ' Joins with "/" whatever FTPDir holds. For example, FTPDir "out" and
                    ' "C:\data\a.csv" give "out/a.csv".
                    Dim remoteFile As String = String.Format("{0}/{1}", FTPDir, filename)

                    ' An existing remote file of the same name is deleted first, so the upload
                    ' replaces it.
                    If conn.Exists(remoteFile) Then
                        conn.DeleteFile(remoteFile)
                    End If

                    conn.UploadFile(fullFileName, remoteFile)

                    ' Success lines end with two line breaks, while error lines below end with
                    ' one.
                    result = result & String.Format("{0}: Transfert de {1}: OK", Now, filename) & vbCrLf & vbCrLf

                Next

                Return True

            Catch ex As Exception
                ' Formatting ex writes its full ToString text into the log, not just the message.
                result = result & String.Format("{0}: [ERROR] Transfert de {1} - Erreur : {2}", Now, filename, ex) & vbCrLf
                Return False
            Finally
                ' Closes only when connected, because the exception may have come from Connect
                ' before any session existed.
                If conn.IsConnected Then conn.Close()
            End Try
        End Using

    End Function

    Public Shared Function DownloadFiles(ByVal localDir As String,
                                         ByVal FTPDir As String,
                                         ByVal FTPWildcard As String,
                                         ByRef result As String) As Boolean

        Using conn As New SecureFTPConnection

            conn.LicenseOwner = "YOUR_LICENSE_OWNER"
            conn.LicenseKey = "YOUR_LICENSE_KEY"
            conn.Protocol = FileTransferProtocol.SFTP
            conn.ServerValidation = SecureFTPServerValidationType.Automatic
            conn.KnownHosts.KnownHostsFile = def.gConfig.FTPKnownHostsFile
            conn.ServerAddress = def.gConfig.FTPServer
            conn.ServerPort = def.gConfig.FTPPort
            conn.UserName = def.gConfig.FTPUser
            conn.Password = def.gConfig.FTPPassword
            conn.Timeout = 5000

            Try
                conn.Connect()

                ' The received count is the difference in local file counts. For example, 10 files
                ' before and 13 after logs 3. Downloads that overwrite a same-named local file add
                ' nothing to the count.
                Dim countBefore As Integer = Directory.EnumerateFiles(localDir).Count

                conn.DownloadMultiple(localDir, FTPDir, FTPWildcard, False)

                Dim countAfter As Integer = Directory.EnumerateFiles(localDir).Count
                result = result & String.Format("{0}: {1} fichier(s) reçu", Now, countAfter - countBefore) & vbCrLf & vbCrLf

                Return True

            Catch ex As Exception
                result = result & String.Format("{0}: [ERROR] Erreur de téléchargement: {1}", Now, ex) & vbCrLf
                Return False
            Finally
                If conn.IsConnected Then
                    conn.Close()
                End If
            End Try
        End Using

    End Function

    Public Shared Function Delete(ByVal fileName As String,
                                  ByVal FTPDir As String,
                                  ByRef result As String) As Boolean

        Using conn As New SecureFTPConnection

            conn.LicenseOwner = "YOUR_LICENSE_OWNER"
            conn.LicenseKey = "YOUR_LICENSE_KEY"
            conn.Protocol = FileTransferProtocol.SFTP
            conn.ServerValidation = SecureFTPServerValidationType.Automatic
            conn.KnownHosts.KnownHostsFile = def.gConfig.FTPKnownHostsFile
            conn.ServerAddress = def.gConfig.FTPServer
            conn.ServerPort = def.gConfig.FTPPort
            conn.UserName = def.gConfig.FTPUser
            conn.Password = def.gConfig.FTPPassword
            ' Only Delete sets ServerDirectory, so the bare fileName is taken relative to FTPDir
            ' rather than being joined with it as in Upload.
            conn.ServerDirectory = FTPDir
            conn.Timeout = 5000

            Try
                conn.Connect()
                ' Nothing is logged on success, only on failure.
                conn.DeleteFile(fileName)
                Return True

            Catch ex As Exception
                result = result & String.Format("{0}: [ERROR] {1} - Erreur lors de la suppression du fichier: {2}", Now, fileName, ex) & vbCrLf
                Return False
            Finally
                If conn.IsConnected Then
                    conn.Close()
                End If
            End Try
        End Using

    End Function

    Public Shared Function Move(ByVal SourceFTPFilename As String,
                                ByVal DestinationFTPFilename As String,
                                ByRef result As String) As Boolean

        Using conn As New SecureFTPConnection

            conn.LicenseOwner = "YOUR_LICENSE_OWNER"
            conn.LicenseKey = "YOUR_LICENSE_KEY"
            conn.Protocol = FileTransferProtocol.SFTP
            conn.ServerValidation = SecureFTPServerValidationType.Automatic
            conn.KnownHosts.KnownHostsFile = def.gConfig.FTPKnownHostsFile
            conn.ServerAddress = def.gConfig.FTPServer
            conn.ServerPort = def.gConfig.FTPPort
            conn.UserName = def.gConfig.FTPUser
            conn.Password = def.gConfig.FTPPassword
            conn.Timeout = 5000

            Try
                conn.Connect()
                ' The move is a single rename call on the server using both paths exactly as
                ' given, with nothing downloaded or re-uploaded.
                conn.RenameFile(SourceFTPFilename, DestinationFTPFilename)
                Return True

            Catch ex As Exception
                result = result & String.Format("{0}: [ERROR] {1} - Erreur lors du déplacement du fichier: {2}", Now, SourceFTPFilename, ex) & vbCrLf
                Return False
            Finally
                If conn.IsConnected Then
                    conn.Close()
                End If
            End Try
        End Using

    End Function

End Class
