Imports System.IO

Public Class FTPOperationsTests

    ''' <summary>
    ''' These folders are created again for each test instance, so tests never share files. The
    ''' remote folder sits under the SFTP root on this machine, which lets the tests seed and check
    ''' it with plain file calls.
    ''' </summary>
    Private ReadOnly remote As String = NewRemoteFolder()
    Private ReadOnly local As String = NewLocalFolder()

    Public Sub New()
        Servers.Configure()
    End Sub

    Private Function LocalFile(name As String, text As String) As String
        Dim p = Path.Combine(local, name)
        File.WriteAllText(p, text)
        Return p
    End Function

    <Fact>
    Public Sub UploadReplacesAFileAndTakesAList()
        ' Seeding a.txt with other text shows that the upload overwrites an existing file.
        File.WriteAllText($"{remote}/a.txt", "ancien")
        Dim result = ""
        Assert.True(FTPOperations.Upload(LocalFile("a.txt", "nouveau"), remote, result))
        Assert.Equal("nouveau", File.ReadAllText($"{remote}/a.txt"))
        ' The list overload reports each file separately in result.
        Assert.True(FTPOperations.Upload(New List(Of String) From {LocalFile("b.txt", "b"), LocalFile("c.txt", "c")}, remote, result))
        Assert.Equal("c", File.ReadAllText($"{remote}/c.txt"))
        Assert.Contains("Transfert de b.txt: OK", result)
    End Sub

    <Fact>
    Public Sub DownloadFilesFetchesTheTxtFiles()
        File.WriteAllText($"{remote}/x.txt", "x")
        File.WriteAllText($"{remote}/y.txt", "y")
        File.WriteAllText($"{remote}/z.csv", "z")
        Dim result = ""
        ' z.csv is filtered out by the pattern, and the names are sorted so the comparison does
        ' not depend on GetFiles order.
        Assert.True(FTPOperations.DownloadFiles(local, remote, "*.txt", result))
        Assert.Equal({"x.txt", "y.txt"}, Directory.GetFiles(local).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("2 fichier(s) reçu", result)
        Assert.True(FTPOperations.DownloadFiles(local, remote, "*.csv", result))
        Assert.True(File.Exists(Path.Combine(local, "z.csv")))
        Assert.Contains("1 fichier(s) reçu", result)
    End Sub

    <Fact>
    Public Sub DeleteAndMove()
        File.WriteAllText($"{remote}/d.txt", "d")
        File.WriteAllText($"{remote}/m.txt", "m")
        Dim result = ""
        ' Delete takes a file name and its folder, while Move takes two full remote paths.
        Assert.True(FTPOperations.Delete("d.txt", remote, result))
        Assert.False(File.Exists($"{remote}/d.txt"))
        Assert.True(FTPOperations.Move($"{remote}/m.txt", $"{remote}/n.txt", result))
        Assert.Equal("m", File.ReadAllText($"{remote}/n.txt"))
        ' Successful calls add nothing to result.
        Assert.Equal("", result)
    End Sub

    <Fact>
    Public Sub FailuresReturnFalseAndAddTheError()
        ' The "avant" prefix checks that failures append to result rather than replace it.
        Dim result = "avant" & vbCrLf
        Assert.False(FTPOperations.Upload(Path.Combine(local, "absent.txt"), remote, result))
        Assert.False(FTPOperations.Move($"{remote}/absent.txt", $"{remote}/ailleurs.txt", result))
        Dim knownHosts = def.gConfig.FTPKnownHostsFile
        def.gConfig.FTPKnownHostsFile = LocalFile("known_hosts", $"[127.0.0.1]:2222 ssh-ed25519 {Convert.ToBase64String(New Byte(50) {})}")
        Assert.False(FTPOperations.Upload(LocalFile("e.txt", "e"), remote, result))
        Assert.False(File.Exists($"{remote}/e.txt"))
        def.gConfig.FTPKnownHostsFile = knownHosts
        ' The wrong password is not restored here, because Servers.Configure builds a new Config
        ' in each test constructor.
        def.gConfig.FTPPassword = "faux"
        Assert.False(FTPOperations.Delete("a.txt", remote, result))
        Assert.False(FTPOperations.DownloadFiles(local, remote, "*.txt", result))
        Assert.StartsWith("avant", result)
        Assert.Contains("absent.txt does not exist", result)
        Assert.Contains("Erreur lors du déplacement du fichier", result)
        Assert.Contains("Erreur lors de la suppression du fichier", result)
        Assert.Contains("Erreur de téléchargement", result)
    End Sub

End Class
