Public Module def

    Public gCxString As String

    Public gConfig As New Config

End Module

Public Class Config
    Public Property FTPServer As String
    Public Property FTPPort As Integer
    Public Property FTPUser As String
    Public Property FTPPassword As String
    Public Property FTPKnownHostsFile As String
    Public Property FTPDownloadDirectory As String
    Public Property IdDepotInternet As Integer
    Public Property IdDepotMagasins As Integer
End Class
