''' <summary>
''' The servers that stubs/start.sh starts on 127.0.0.1, as def expects them.
''' </summary>
Public Module Servers

    Public Const DepotMagasins As Integer = 1
    Public Const DepotInternet As Integer = 2
    Public Const SftpRoot As String = "/srv/brironex"

    Public Sub Configure()
        def.gCxString = "Data Source=127.0.0.1,14330;Initial Catalog=Detail;User ID=detail;Password=detail"
        def.gConfig = New Config With {.FTPServer = "127.0.0.1", .FTPPort = 2222, .FTPUser = "brironex", .FTPPassword = "brironex",
                                       .FTPDownloadDirectory = SftpRoot, .IdDepotInternet = DepotInternet, .IdDepotMagasins = DepotMagasins}
    End Sub

End Module
