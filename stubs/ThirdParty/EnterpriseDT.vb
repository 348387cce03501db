' Stand-in for EnterpriseDT's edtFTPnet/PRO (commercial, can't be had here): the members of
' SecureFTPConnection that FTPOperations calls, SFTP only, handing on to SSH.NET's SftpClient.
' LicenseOwner and LicenseKey are plain properties: no key is checked or made.
Imports System.IO
Imports Renci.SshNet

Namespace EnterpriseDT.Net.Ftp

    Public Enum FileTransferProtocol
        SFTP
    End Enum

    Public Enum SecureFTPServerValidationType
        None
    End Enum

    Public Class SecureFTPConnection
        Implements IDisposable

        Private client As SftpClient

        Public Property LicenseOwner As String
        Public Property LicenseKey As String
        Public Property Protocol As FileTransferProtocol
        Public Property ServerValidation As SecureFTPServerValidationType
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
