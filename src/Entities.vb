Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace DataAccess

    <Table(Name:="dbo.Article")>
    Public Class Article
        <Column(IsPrimaryKey:=True)> Public Property id As Long
        <Column> Public Property dernierPA As Decimal
    End Class

    <Table(Name:="dbo.ArticleSpecial")>
    Public Class ArticleSpecial
    End Class

    <Table(Name:="dbo.Taille")>
    Public Class Taille
    End Class

    <Table(Name:="dbo.Model")>
    Public Class Model
    End Class

    <Table(Name:="dbo.FournMag")>
    Public Class FournMag
    End Class

    <Table(Name:="dbo.SousCategorie")>
    Public Class SousCategorie
    End Class

    <Table(Name:="dbo.Categorie")>
    Public Class Categorie
    End Class

    <Table(Name:="dbo.StockMag")>
    Public Class StockMag
        Private _Article As EntityRef(Of Article)
        <Column(IsPrimaryKey:=True)> Public Property idMag As Integer
        <Column(IsPrimaryKey:=True)> Public Property idArt As Long
        <Column> Public Property quantite As Decimal
        <Column> Public Property prixVente As Decimal

        <Association(Storage:="_Article", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=True)>
        Public ReadOnly Property Article As Article
            Get
                Return _Article.Entity
            End Get
        End Property
    End Class

    <Table(Name:="dbo.Commande")>
    Public Class Commande
        <Column(IsPrimaryKey:=True)> Public Property id As Integer
        <Column> Public Property idMag As Integer
        <Column> Public Property idFourn As Integer
    End Class

    <Table(Name:="dbo.LigneCom")>
    Public Class LigneCom
        <Column(IsPrimaryKey:=True)> Public Property idCom As Integer
        <Column(IsPrimaryKey:=True)> Public Property idArt As Long
        <Column> Public Property prixAchat As Decimal
        <Column> Public Property prixVente As Decimal
        <Column> Public Property prixAchatExpediteur As Decimal
    End Class

    <Table(Name:="dbo.LivraisonRetour")>
    Public Class LivraisonRetour
        <Column(IsPrimaryKey:=True)> Public Property id As Integer
        <Column> Public Property idFourn As Integer
    End Class

    <Table(Name:="dbo.LigneLivr")>
    Public Class LigneLivr
        <Column(IsPrimaryKey:=True)> Public Property id As Long
        <Column> Public Property idLivr As Integer
        <Column> Public Property idArt As Long
        <Column> Public Property quantite As Decimal
        <Column> Public Property prixAchat As Decimal
        <Column> Public Property prixVente As Decimal
    End Class

    <Table(Name:="dbo.Mod_Crit")>
    Public Class Mod_Crit
    End Class

    <Table(Name:="dbo.Critere")>
    Public Class Critere
    End Class

    <Table(Name:="dbo.couleur")>
    Public Class couleur
    End Class

End Namespace
