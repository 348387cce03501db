Imports System.Configuration
Imports DataOperations

''' <summary>
''' Runs the import of both depots with the servers that App.config names, then prints the log.
''' </summary>
Module Program

    Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        def.gCxString = ConfigurationManager.ConnectionStrings("Detail").ConnectionString
        def.gConfig = New Config With {
            .FTPServer = settings("FTPServer"),
            .FTPPort = CInt(settings("FTPPort")),
            .FTPUser = settings("FTPUser"),
            .FTPPassword = settings("FTPPassword"),
            .FTPKnownHostsFile = settings("FTPKnownHostsFile"),
            .FTPDownloadDirectory = settings("FTPDownloadDirectory"),
            .IdDepotInternet = CInt(settings("IdDepotInternet")),
            .IdDepotMagasins = CInt(settings("IdDepotMagasins"))}

        Dim import As New BrironexImport()
        import.Start()
        Console.WriteLine(import.log)
    End Sub

End Module
