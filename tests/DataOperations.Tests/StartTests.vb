Imports System.IO

Public Class StartTests

    Public Sub New()
        Servers.Configure()
    End Sub

    <Fact>
    Public Sub StartBooksMovesAndUploadsTheLog()
        Dim id = Guid.NewGuid().ToString("N")
        ' Takes the next free article id: max plus 1, or 1 on an empty table.
        Dim idArt = CLng(Db.Scalar("SELECT coalesce(max(id), 0) + 1 FROM dbo.article"))
        Db.Exec("INSERT INTO dbo.article (id) VALUES (@p0)", idArt)
        ' With a stock of 5, the file's value of 2 must end as 2 rather than 3, showing that the
        ' import sets the quantity and does not subtract.
        Db.Exec("INSERT INTO dbo.stockmag (idmag, idart, quantite) VALUES (@p0, @p1, 5)", DepotMagasins, idArt)
        File.WriteAllText($"{SftpRoot}/B2B/Stock_{id}.txt", $"{idArt};2")
        ' An Art_ file is expected to remain in place, not be archived.
        File.WriteAllText($"{SftpRoot}/B2B/Art_{id}.txt", "ignoré")
        ' A file with an unknown prefix is expected in the B2C Erreurs folder.
        File.WriteAllText($"{SftpRoot}/B2C/Inconnu_{id}.txt", "x")
        ' A snapshot of the Logs folder taken before the run lets Single find the one log that
        ' Start uploads.
        Dim logsBefore = Directory.GetFiles($"{SftpRoot}/Logs")

        Dim import As New BrironexImport()
        import.Start()

        Assert.True(File.Exists($"{SftpRoot}/B2B/Archives/Stock_{id}.txt"))
        Assert.True(File.Exists($"{SftpRoot}/B2B/Art_{id}.txt"))
        Assert.True(File.Exists($"{SftpRoot}/B2C/Erreurs/Inconnu_{id}.txt"))
        Assert.Equal(2D, CDec(Db.Scalar("SELECT quantite FROM dbo.stockmag WHERE idart = @p0", idArt)))
        Assert.False(import.globalResultIsSuccess)
        Dim newLog = Directory.GetFiles($"{SftpRoot}/Logs").Except(logsBefore).Single()
        Assert.Contains($"Ajustement de stock. Fichier Stock_{id}.txt", File.ReadAllText(newLog))
    End Sub

End Class
