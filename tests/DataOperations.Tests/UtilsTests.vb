Imports System.IO

Public Class UtilsTests

    Public Sub New()
        Servers.Configure()
    End Sub

    <Fact>
    Public Sub StringRules()
        ' A semicolon becomes a space and CRLF becomes <br>, while a lone LF is kept.
        Assert.Equal("a b<br>c" & vbLf & "d", CleanupMultilineStr("a;b" & vbCrLf & "c" & vbLf & "d"))
        ' Letters are upper-cased; the space, the slash and # become "-", and "." stays.
        Assert.Equal("AB-C-.-", NormalizeStrMAN("ab c/.#"))
        ' Same as NormalizeStrMAN, except that # is kept.
        Assert.Equal("AB-C-.#", NormalizeStrMANDiese("ab c/.#"))
        ' "/", "+", "*" and "_" are kept, and "é" becomes "-".
        Assert.Equal("AB-C/.-+*_-", NormalizeStrMAN2("ab c/.#+*_é"))
    End Sub

    <Fact>
    Public Sub StrToDateTakesEightFourteenAndFifteenCharacters()
        Assert.Equal(New DateTime(2026, 3, 1), StrToDate("20260301"))
        Assert.Equal(New DateTime(2026, 3, 1, 13, 45, 10), StrToDate("20260301134510"))
        ' The fifteenth character is ignored, giving the same time as the 14-character input.
        Assert.Equal(New DateTime(2026, 3, 1, 13, 45, 10), StrToDate("202603011345109"))
        Assert.ThrowsAny(Of Exception)(Function() StrToDate("2026030"))
        ' Month 13 throws even though the length is valid.
        Assert.ThrowsAny(Of Exception)(Function() StrToDate("20261301"))
    End Sub

    <Fact>
    Public Sub DepotNamesAndIds()
        Assert.Equal("B2B", MagToDepotName(DepotMagasins))
        Assert.Equal("B2C", MagToDepotName(DepotInternet))
        Assert.Equal(DepotInternet, DepotNameToMag("B2C"))
        Assert.Equal(DepotMagasins, DepotNameToMag("B2B"))
        Assert.True(IsDepot(DepotInternet))
        Assert.False(IsDepot(99))
        Assert.ThrowsAny(Of Exception)(Function() MagToDepotName(99))
        ' Depot names are case-sensitive: "b2c" throws.
        Assert.ThrowsAny(Of Exception)(Function() DepotNameToMag("b2c"))
    End Sub

    <Fact>
    Public Sub GetTmpDirMakesTheDepotFolders()
        Dim dir = GetTmpDir()
        Assert.True(Directory.Exists(Path.Combine(dir, "B2B")))
        Assert.True(Directory.Exists(Path.Combine(dir, "B2C")))
        ' A second call returns the same path, so the folder is reused rather than recreated
        ' elsewhere.
        Assert.Equal(dir, GetTmpDir())
    End Sub

End Class
