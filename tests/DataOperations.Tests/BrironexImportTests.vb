Imports System.IO

Public Class BrironexImportTests

    Private Shared nextId As Integer = (Environment.TickCount And &HFFFF) * 1000
    Private ReadOnly dir As String = NewLocalFolder()
    Private ReadOnly import As New BrironexImport With {.idCurrentDepot = DepotMagasins}

    Public Sub New()
        Servers.Configure()
    End Sub

    Private Shared Function NewId() As Integer
        Return Threading.Interlocked.Increment(nextId)
    End Function

    ''' <summary>A line of ";"-separated fields: the given fields at their index, the others empty.</summary>
    Private Shared Function Line(count As Integer, ParamArray fields As Object()) As String
        Dim values(count - 1) As String
        For i = 0 To fields.Length - 1 Step 2
            values(CInt(fields(i))) = CStr(fields(i + 1))
        Next
        Return String.Join(";", values)
    End Function

    Private Function Process(name As String, ParamArray lines As String()) As Boolean
        Dim path = IO.Path.Combine(dir, name)
        File.WriteAllLines(path, lines)
        Return import.ProcessFile(path)
    End Function

    Private Shared Function NewArticle(dernierPA As Decimal, ParamArray stock As Object()) As Long
        Dim id = NewId()
        Db.Exec("INSERT INTO dbo.article (id, dernierpa) VALUES (@p0, @p1)", CLng(id), dernierPA)
        For i = 0 To stock.Length - 1 Step 3
            Db.Exec("INSERT INTO dbo.stockmag (idmag, idart, quantite, prixvente) VALUES (@p0, @p1, @p2, @p3)", stock(i), CLng(id), stock(i + 1), stock(i + 2))
        Next
        Return id
    End Function

    Private Shared Function NewOrder(idMag As Integer, idFourn As Integer, ParamArray lines As Object()) As Integer
        Dim id = NewId()
        Db.Exec("INSERT INTO dbo.commande (id, idmag, idfourn) VALUES (@p0, @p1, @p2)", id, idMag, idFourn)
        For i = 0 To lines.Length - 1 Step 4
            Db.Exec("INSERT INTO dbo.lignecom (idcom, idart, prixachat, prixvente, prixachatexpediteur) VALUES (@p0, @p1, @p2, @p3, @p4)", id, lines(i), lines(i + 1), lines(i + 2), lines(i + 3))
        Next
        Return id
    End Function

    Private Shared Function Stock(idMag As Integer, idArt As Long) As Decimal
        Return CDec(Db.Scalar("SELECT quantite FROM dbo.stockmag WHERE idmag = @p0 AND idart = @p1", idMag, idArt))
    End Function

    Private Shared Function Count(sql As String, ParamArray values As Object()) As Long
        Return CLng(Db.Scalar(sql, values))
    End Function

    Private Shared Function RecepHeader(idCom As Integer, store As Integer) As String
        Return Line(21, 0, "E", 5, idCom, 6, $"{store}-MAG{store}", 7, $"N{idCom}", 20, "20260301")
    End Function

    Private Shared Function RecepLine(idArt As Long, qty As Integer) As String
        Return Line(26, 0, "L", 5, idArt, 25, qty)
    End Function

    <Fact>
    Public Sub RecepBooksADeliveryNote()
        Dim a1 = NewArticle(5D, DepotMagasins, 2D, 25D)
        Dim a2 = NewArticle(7D, DepotMagasins, 0D, 30D)
        Dim idCom = NewOrder(DepotMagasins, 50, a1, 10D, 20D, 9D)
        Assert.True(Process($"Recep_{idCom}.txt", RecepHeader(idCom, 50), RecepLine(a1, 3), RecepLine(a2, 1)))

        Dim bl = Db.Rows("SELECT id, type, idmag, idfourn, numero FROM dbo.livraisonretour WHERE idcom = @p0", idCom).Single()
        Assert.Equal({CObj(CShort(1)), DepotMagasins, 50, $"N{idCom}"}, bl.Skip(1))
        Dim lines = Db.Rows("SELECT idart, quantite, prixachat, prixvente, prixachatexp FROM dbo.lignelivr WHERE idlivr = @p0 ORDER BY idart", bl(0))
        Assert.Equal({3D, 10D, 20D, 9D}, lines(0).Skip(1).Select(Function(v) CDec(v)))
        Assert.Equal({1D, 7D, 30D, 7D}, lines(1).Skip(1).Select(Function(v) CDec(v)))
        Assert.Equal(3D, CDec(Db.Scalar("SELECT quantitelivree FROM dbo.lignecom WHERE idcom = @p0", idCom)))
        Assert.Equal(5D, Stock(DepotMagasins, a1))
        Assert.Equal(1D, Stock(DepotMagasins, a2))
        Assert.Equal(2L, Count("SELECT count(*) FROM dbo.stata WHERE idbl = @p0", bl(0)))
        Assert.Equal(1L, Count("SELECT count(*) FROM dbo.operation WHERE idinterne = @p0 AND qtt = 4 AND montant = 37", bl(0)))
        Assert.Contains($"[WARNING] L'article {a2} (quantité 1) n'est pas dans le BC {idCom}", import.log)
        Assert.Contains("Azure-Succés", CStr(Db.Scalar("SELECT nomlieu FROM dbo.operation WHERE operation LIKE @p0", $"%N{idCom}%Recep_{idCom}.txt")))
    End Sub

    <Fact>
    Public Sub SortBooksAnInternalDeliveryNote()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 25D)
        Dim a3 = NewArticle(5D)
        Dim store = NewId()
        Dim idCom = NewOrder(DepotMagasins, store, a1, 10D, 20D, 9D)
        Dim header = Line(11, 0, "E", 3, $"{idCom}-1", 10, "20260302093000")
        Assert.True(Process($"Sort_{idCom}.txt", header, Line(8, 0, "L", 3, a1, 7, 2), Line(8, 0, "L", 3, a3, 7, 4), Line(8, 0, "L", 3, a1, 7, 1)))

        Dim bl = Db.Rows("SELECT id, type, numero FROM dbo.livraisonretour WHERE idcom = @p0", idCom).Single()
        Assert.Equal({CObj(CShort(3)), "1"}, bl.Skip(1))
        Dim lines = Db.Rows("SELECT idart, quantite FROM dbo.lignelivr WHERE idlivr = @p0", bl(0))
        Assert.Equal(a1, CLng(lines.Single()(0)))
        Assert.Equal(3D, CDec(lines.Single()(1)))
        Assert.Equal(7D, Stock(DepotMagasins, a1))
        Assert.Contains($"L'article {a3} (quantité 4) n'est pas dans le BCI {idCom}", import.log)
    End Sub

    <Fact>
    Public Sub StockAdjustsTheArticlesThatDiffer()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 0D)
        Dim a2 = NewArticle(5D, DepotMagasins, 4D, 0D)
        Assert.True(Process($"Stock_{a1}.txt", $"{a1};7", $"{a2};4"))

        Assert.Equal(7D, Stock(DepotMagasins, a1))
        Assert.Equal(4D, Stock(DepotMagasins, a2))
        Dim lignes = Db.Rows("SELECT idart, ecart FROM dbo.inventligne WHERE idart IN (@p0, @p1)", a1, a2)
        Assert.Equal(a1, CLng(lignes.Single()(0)))
        Assert.Equal(3D, CDec(lignes.Single()(1)))
    End Sub

    <Fact>
    Public Sub MvtinvBooksOneInventoryPerBlock()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 0D)
        Dim a2 = NewArticle(5D, DepotMagasins, 4D, 0D)
        Dim header = Line(5, 0, "E", 1, "INV", 4, "20260303")
        Assert.True(Process($"Mvtinv_{a1}.txt", header, Line(11, 0, "L", 2, a1, 9, "S", 10, 2), Line(11, 0, "L", 2, a2, 9, "E", 10, 3),
                            header, Line(11, 0, "L", 2, a1, 9, "S", 10, 1)))

        Assert.Equal(7D, Stock(DepotMagasins, a1))
        Assert.Equal(7D, Stock(DepotMagasins, a2))
        Assert.Equal(2L, Count("SELECT count(DISTINCT idlog) FROM dbo.inventligne WHERE idart = @p0", CLng(a1)))
    End Sub

    <Fact>
    Public Sub RcpRetCorrectsAndClosesTheReturn()
        Dim store = NewId()
        Dim a1 = NewArticle(5D, store, 10D, 0D)
        Dim a2 = NewArticle(5D, store, 10D, 0D)
        Dim idBL = CInt(Db.Scalar("INSERT INTO dbo.livraisonretour (type, idmag, idfourn) VALUES (3, @p0, @p1) RETURNING id", store, DepotMagasins))
        Db.Exec("INSERT INTO dbo.lignelivr (idlivr, idart, quantite, prixachat) VALUES (@p0, @p1, 5, 10), (@p0, @p2, 2, 10)", idBL, a1, a2)
        Dim header = Line(21, 0, "E", 5, idBL, 6, $"{store}-MAG", 7, "RET1", 20, "20260304")
        Assert.True(Process($"RcpRet_{idBL}.txt", header, RecepLine(a1, 4), RecepLine(a2, 2)))

        Assert.Equal({4D, 2D}, Db.Rows("SELECT quantite FROM dbo.lignelivr WHERE idlivr = @p0 ORDER BY idart", idBL).Select(Function(r) CDec(r(0))))
        Assert.Equal(11D, Stock(store, a1))
        Assert.Equal(10D, Stock(store, a2))
        Assert.Equal(-4D, CDec(Db.Scalar("SELECT sum(quantite) FROM dbo.stata WHERE idbl = @p0 AND idmag = @p1 AND idart = @p2", idBL, store, a1)))
        Assert.True(CBool(Db.Scalar("SELECT cloture FROM dbo.livraisonretour WHERE id = @p0", idBL)))
        Assert.Equal(2L, Count("SELECT count(*) FROM dbo.operation WHERE idinterne = @p0 AND typeop = 1", idBL))
    End Sub

    <Fact>
    Public Sub FailedOrdersBookNothing()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 0D)
        Dim absent = NewId()
        Dim otherDepot = NewOrder(DepotInternet, 50, a1, 10D, 20D, 9D)
        Process($"Recep_{absent}.txt", RecepHeader(absent, 50), RecepLine(a1, 1))
        Process($"Recep_{otherDepot}.txt", RecepHeader(otherDepot, 50), RecepLine(a1, 1))

        Assert.Contains($"[ERROR] Bon de commande {absent} de MAG50 introuvable", import.log)
        Assert.Contains($"Le magasin {DepotMagasins} ne correspond pas à celui du bon {DepotInternet}", import.log)
        Assert.Equal(0L, Count("SELECT count(*) FROM dbo.livraisonretour WHERE idcom IN (@p0, @p1)", absent, otherDepot))
        Assert.Equal(10D, Stock(DepotMagasins, a1))
    End Sub

    <Fact>
    Public Sub StockFileWithAnUnknownArticleOrNoDifference()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 0D)
        Dim unknown = NewId()
        Process($"Stock_{a1}.txt", $"{a1};7", $"{unknown};1")
        Assert.Contains($"Article {unknown} introuvable dans le stock du magasin {DepotMagasins}", import.log)
        Assert.Equal(10D, Stock(DepotMagasins, a1))

        import.log = ""
        Assert.True(Process($"Stock_{unknown}.txt", $"{a1};10"))
        Assert.DoesNotContain("[ERROR]", import.log)
        Assert.Equal(0L, Count("SELECT count(*) FROM dbo.inventligne WHERE idart = @p0", a1))
    End Sub

    <Fact>
    Public Sub IgnoredAndUnknownPrefixes()
        Assert.False(Process("Art_1.txt", "x"))
        Assert.False(Process("ConfSort_1.txt", "x"))
        Assert.False(Process("Appro_1.txt", "x"))
        Dim name = $"Inconnu_{NewId()}.txt"
        Assert.True(Process(name, "x"))
        Assert.Equal("Azure-Échec", Db.Scalar("SELECT nomlieu FROM dbo.operation WHERE operation = @p0", $"Préfixe de fichier inconnu pour {name}"))
    End Sub

    <Fact>
    Public Sub AFailedBlockIsRolledBackAndStopsTheFile()
        Dim a1 = NewArticle(5D, DepotMagasins, 10D, 0D)
        Dim unknown = NewId()
        Dim header = Line(5, 0, "E", 1, "INV", 4, "20260303")
        Dim mvt = Function(idArt As Long) Line(11, 0, "L", 2, idArt, 9, "S", 10, 1)
        Process($"Mvtinv_{a1}.txt", header, mvt(a1), header, mvt(a1), mvt(unknown), header, mvt(a1))

        Assert.Equal(9D, Stock(DepotMagasins, a1))
        Assert.Equal(1L, Count("SELECT count(*) FROM dbo.inventligne WHERE idart = @p0", CLng(a1)))
        Assert.Contains("[ERROR] opération échouée", import.log)
    End Sub

End Class
