''' <summary>
''' Checks SaveOption and LogOperation against the live database: an option row is inserted once and
''' then updated in place, and each journal call adds one row whose place name reflects success or
''' failure.
''' </summary>
Public Class DatabaseTests

    Public Sub New()
        Servers.Configure()
    End Sub

    <Fact>
    Public Sub SaveOptionInsertsThenUpdates()
        ' The 23-character name is unique to this run, so the first lookup finds no row.
        Dim name = "opt" & Guid.NewGuid().ToString("N").Substring(0, 20)
        Assert.Null(GetOption(name))
        SaveOption(name, "premier")
        Assert.Equal("premier", GetOption(name))
        SaveOption(name, "second")
        Assert.Equal("second", GetOption(name))
        ' A count of 1 shows the second save updated the row rather than adding one.
        Assert.Equal(1L, Db.Scalar("SELECT count(*) FROM dbo.version WHERE nom = @p0", name))
    End Sub

    <Fact>
    Public Sub LogOperationWritesTheJournal()
        Dim text = "journal " & Guid.NewGuid().ToString()
        LogOperation(True, "7", text, 12.5D, 3D)
        LogOperation(False, "7", text, 0D, 0D)
        Dim rows = Db.Rows("SELECT nomLieu, montant, idMag FROM dbo.operation WHERE operation = @p0 ORDER BY id", text)
        Assert.Equal(2, rows.Count)
        Assert.Equal("Azure-Succés", rows(0)(0))
        Assert.Equal(12.5D, CDec(rows(0)(1)))
        ' The store passed as the string "7" is read back as the integer 7.
        Assert.Equal(7, rows(0)(2))
        Assert.Equal("Azure-Échec", rows(1)(0))
    End Sub

End Class
