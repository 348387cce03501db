' Stand-in for EnterpriseDT's edtFTPnet/PRO (commercial, can't be had here): the members of
' SecureFTPConnection that FTPOperations calls, SFTP only, handing on to SSH.NET's SftpClient.
' With ServerValidation Automatic, the server's host key must stand in KnownHosts.KnownHostsFile
' (OpenSSH known_hosts format, host names not hashed), else Connect fails.
' LicenseOwner and LicenseKey are plain properties: no key is checked or made.
Imports System.IO
Imports Renci.SshNet

Namespace EnterpriseDT.Net.Ftp

    Public Enum FileTransferProtocol
        SFTP
    End Enum

    Public Enum SecureFTPServerValidationType
        None
        Automatic
    End Enum

    Public Class KnownHostsManager
        Public Property KnownHostsFile As String

        ''' <summary>True when a line of KnownHostsFile names host (as [host]:port off port 22) with this key.</summary>
        Public Function IsKnown(ByVal host As String, ByVal port As Integer, ByVal hostKey As Byte()) As Boolean
            If String.IsNullOrEmpty(KnownHostsFile) OrElse Not File.Exists(KnownHostsFile) Then Return False
            Dim name = If(port = 22, host, $"[{host}]:{port}")
            Dim key = Convert.ToBase64String(hostKey)
            For Each line In File.ReadLines(KnownHostsFile)
                Dim fields = line.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If fields.Length >= 3 AndAlso fields(0).Split(","c).Contains(name) AndAlso fields(2) = key Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class SecureFTPConnection
        Implements IDisposable

        Private client As SftpClient

        Public Property LicenseOwner As String
        Public Property LicenseKey As String
        Public Property Protocol As FileTransferProtocol
        Public Property ServerValidation As SecureFTPServerValidationType
        Public ReadOnly Property KnownHosts As New KnownHostsManager
        Public Property ServerAddress As String
        Public Property ServerPort As Integer = 22
        Public Property UserName As String
        Public Property Password As String
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer
        ''' <summary>The working folder after Connect.</summary>
        Public Property ServerDirectory As String

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return client IsNot Nothing AndAlso client.IsConnected
            End Get
        End Property

        Public Sub Connect()
            client = New SftpClient(ServerAddress, ServerPort, UserName, Password)
            If Timeout > 0 Then client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
            If ServerValidation = SecureFTPServerValidationType.Automatic Then
                AddHandler client.HostKeyReceived, Sub(sender, e) e.CanTrust = KnownHosts.IsKnown(ServerAddress, ServerPort, e.HostKey)
            End If
            client.Connect()
            If Not String.IsNullOrEmpty(ServerDirectory) Then client.ChangeDirectory(ServerDirectory)
        End Sub

        Public Function Exists(ByVal remoteFile As String) As Boolean
            Return client.Exists(remoteFile)
        End Function

        Public Sub DeleteFile(ByVal remoteFile As String)
            client.DeleteFile(remoteFile)
        End Sub

        Public Sub UploadFile(ByVal localPath As String, ByVal remoteFile As String)
            Using input = File.OpenRead(localPath)
                client.UploadFile(input, remoteFile)
            End Using
        End Sub

        Public Sub RenameFile(ByVal fromFile As String, ByVal toFile As String)
            client.RenameFile(fromFile, toFile)
        End Sub

        ''' <summary>
        ''' Fetches the files of remoteDir whose name matches wildcard (* and ?) into localDir, and
        ''' those of its subfolders too when recursive.
        ''' </summary>
        Public Sub DownloadMultiple(ByVal localDir As String, ByVal remoteDir As String, ByVal wildcard As String, ByVal recursive As Boolean)
            For Each entry In client.ListDirectory(remoteDir)
                If entry.IsRegularFile AndAlso entry.Name Like wildcard Then
                    Using output = File.Create(Path.Combine(localDir, entry.Name))
                        client.DownloadFile(entry.FullName, output)
                    End Using
                ElseIf recursive AndAlso entry.IsDirectory AndAlso entry.Name <> "." AndAlso entry.Name <> ".." Then
                    Dim subDir = Directory.CreateDirectory(Path.Combine(localDir, entry.Name)).FullName
                    DownloadMultiple(subDir, entry.FullName, wildcard, True)
                End If
            Next
        End Sub

        Public Sub Close()
            client.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If client IsNot Nothing Then client.Dispose()
        End Sub

    End Class

End Namespace
