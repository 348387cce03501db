<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The servers that stubs/start.sh starts on 127.0.0.1, as def expects them.
''' </summary>
Public Module Servers

    ''' <summary>
    ''' Tests and the library share the global def state, so test parallelization is disabled for
    ''' the assembly.
    ''' </summary>
    Public Const DepotMagasins As Integer = 1
    Public Const DepotInternet As Integer = 2
    Public Const SftpRoot As String = "/srv/brironex"

    ''' <summary>
    ''' Assigns a new Config each time, so settings a test changed never carry into the next test.
    ''' </summary>
    Public Sub Configure()
        def.gCxString = "Data Source=127.0.0.1,14330;Initial Catalog=Detail;User ID=detail;Password=detail"
        def.gConfig = New Config With {.FTPServer = "127.0.0.1", .FTPPort = 2222, .FTPUser = "brironex", .FTPPassword = "brironex",
                                       .FTPKnownHostsFile = "/tmp/dataops/ssh/known_hosts",
                                       .FTPDownloadDirectory = SftpRoot, .IdDepotInternet = DepotInternet, .IdDepotMagasins = DepotMagasins}
    End Sub

    ''' <summary>A new empty folder of the SFTP user, under SftpRoot.</summary>
    Public Function NewRemoteFolder() As String
        Dim dir = $"{SftpRoot}/test-{Guid.NewGuid():N}"
        ' install -d creates the folder owned by the SFTP user, which lets uploads write there.
        ' WaitForExit ensures the folder exists before its path is returned.
        Process.Start("install", $"-d -o brironex {dir}").WaitForExit()
        Return dir
    End Function

    Public Function NewLocalFolder() As String
        ' A GUID-named temp folder, so each caller gets its own empty folder.
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

End Module
