' Gives typed access to the Detail database through LINQ to SQL. Each table property returns the
' context's Table(Of T) for one entity class, and each function wraps one stored procedure. The
' constructors that take no mapping source all share one attribute-based source, so mappings come
' from the attributes on the entity classes. The procedure wrappers pass their arguments, in
' declared order, to ExecuteMethodCall, which binds them using the attributes on the wrapper
' itself. Wrappers with a ByRef id or num copy the output parameter back into the caller's
' variable before returning the procedure's result.
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace DataAccess

<Database(Name:="Detail")> _
Public Class dcCCBrironexDataContext
	Inherits DataContext

	''' <summary>
	''' Shared by every instance built without its own source, so the attribute mapping model is
	''' built once and reused rather than rebuilt for each context.
	''' </summary>
	Private Shared mappingSource As MappingSource = New AttributeMappingSource()

	Public Sub New()
        ' Takes its connection from the DetailConnectionString application setting, so this form
        ' connects wherever that setting points.
        MyBase.New(My.Settings.DetailConnectionString, mappingSource)
	End Sub

    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
	End Sub

	''' <summary>
	''' The caller's connection object is used as given rather than a new one being built from a
	''' string.
	''' </summary>
	Public Sub New(ByVal connection As IDbConnection)
		MyBase.New(connection, mappingSource)
	End Sub

	''' <summary>
	''' The parameter hides the shared field of the same name, so this overload uses the caller's
	''' source and not the shared one.
	''' </summary>
	Public Sub New(ByVal connection As String, ByVal mappingSource As MappingSource)
		MyBase.New(connection, mappingSource)
	End Sub

	Public Sub New(ByVal connection As IDbConnection, ByVal mappingSource As MappingSource)
		MyBase.New(connection, mappingSource)
	End Sub

	''' <summary>
	''' GetTable returns the table this context holds for the type, so queries and pending inserts
	''' through this property share the context's identity cache and change tracking.
	''' </summary>
	Public ReadOnly Property Version() As Table(Of Version)
		Get
			Return Me.GetTable(Of Version)
		End Get
	End Property

	Public ReadOnly Property Articles() As Table(Of Article)
		Get
			Return Me.GetTable(Of Article)
		End Get
	End Property

    Public ReadOnly Property ArticleSpecials() As Table(Of ArticleSpecial)
        Get
            Return Me.GetTable(Of ArticleSpecial) 
        End Get
    End Property

    Public ReadOnly Property Tailles() As Table(Of Taille)
		Get
			Return Me.GetTable(Of Taille)
		End Get
	End Property

	Public ReadOnly Property Models() As Table(Of Model)
		Get
			Return Me.GetTable(Of Model)
		End Get
	End Property

	Public ReadOnly Property FournMags() As Table(Of FournMag)
		Get
			Return Me.GetTable(Of FournMag)
		End Get
	End Property

	Public ReadOnly Property SousCategories() As Table(Of SousCategorie)
		Get
			Return Me.GetTable(Of SousCategorie)
		End Get
	End Property

	Public ReadOnly Property Categories() As Table(Of Categorie)
		Get
			Return Me.GetTable(Of Categorie)
		End Get
	End Property

	Public ReadOnly Property StockMags() As Table(Of StockMag)
		Get
			Return Me.GetTable(Of StockMag)
		End Get
	End Property

	''' <summary>
	''' Like the other table properties, this only hands back the table; no SQL runs until a query
	''' over it is enumerated or SubmitChanges is called.
	''' </summary>
	Public ReadOnly Property Commande() As Table(Of Commande)
		Get
			Return Me.GetTable(Of Commande)
		End Get
	End Property

	Public ReadOnly Property LigneCom() As Table(Of LigneCom)
		Get
			Return Me.GetTable(Of LigneCom)
		End Get
	End Property

	Public ReadOnly Property LivraisonRetour() As Table(Of LivraisonRetour)
		Get
			Return Me.GetTable(Of LivraisonRetour)
		End Get
	End Property

	Public ReadOnly Property LigneLivr() As Table(Of LigneLivr)
		Get
			Return Me.GetTable(Of LigneLivr)
		End Get
	End Property

	Public ReadOnly Property Mod_Crit() As Table(Of Mod_Crit)
		Get
			Return Me.GetTable(Of Mod_Crit)
		End Get
	End Property

	Public ReadOnly Property Critere() As Table(Of Critere)
		Get
			Return Me.GetTable(Of Critere)
		End Get
	End Property

	Public ReadOnly Property couleur() As Table(Of couleur)
		Get
			Return Me.GetTable(Of couleur)
		End Get
	End Property

	''' <summary>
	''' Runs dbo.LogOperation; any argument left as Nothing is sent as SQL NULL, and the Integer
	''' returned is the procedure's RETURN value, not a row count.
	''' </summary>
	<FunctionAttribute(Name:="dbo.LogOperation")> _
	Public Function LogOperation(<Parameter(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByVal lieu As System.Nullable(Of Integer), <Parameter(DbType:="VarChar(256)")> ByVal operation As String, <Parameter(DbType:="Decimal(19,2)")> ByVal montant As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(9,2)")> ByVal qtt As System.Nullable(Of Decimal), <Parameter(DbType:="Int")> ByVal idInterne As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByVal typeOp As System.Nullable(Of Integer), <Parameter(DbType:="VarChar(50)")> ByVal nomLieu As String, <Parameter(DbType:="Bit")> ByVal modifStock As System.Nullable(Of Boolean), <Parameter(DbType:="Bit")> ByVal modifStat As System.Nullable(Of Boolean)) As Integer
		' GetCurrentMethod hands ExecuteMethodCall this method's own attributes, which name the
		' procedure and give each parameter's SQL type, so the argument list must stay in the same
		' order as the method's parameters.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idMag, lieu, operation, montant, qtt, idInterne, typeOp, nomLieu, modifStock, modifStat)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Because id is ByRef, it is sent as an input/output parameter, and its value after the call
	''' replaces the caller's variable.
	''' </summary>
	<FunctionAttribute(Name:="dbo.AddBL")> _
	Public Function AddBL(<Parameter(DbType:="TinyInt")> ByVal type As System.Nullable(Of Byte), <Parameter(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByVal idFourn As System.Nullable(Of Integer), <Parameter(DbType:="VarChar(10)")> ByVal numero As String, <Parameter(DbType:="VarChar(10)")> ByVal dateLivr As String, <Parameter(DbType:="Bit")> ByVal pointe As System.Nullable(Of Boolean), <Parameter(DbType:="Int")> ByVal idFact As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByVal idCom As System.Nullable(Of Integer), <Parameter(DbType:="Decimal(19,2)")> ByVal totAtypique As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(19,2)")> ByVal remise As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(19,2)")> ByVal comRetro As System.Nullable(Of Decimal), <Parameter(DbType:="VarChar(300)")> ByVal obs As String, <Parameter(DbType:="Bit")> ByVal tempo As System.Nullable(Of Boolean), <Parameter(DbType:="Int")> ByRef id As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), type, idMag, idFourn, numero, dateLivr, pointe, idFact, idCom, totAtypique, remise, comRetro, obs, tempo, id)
		' GetParameterValue counts from zero, so 13 is id, the last of the fourteen parameters;
		' adding or moving a parameter before it means changing this index.
		id = CType(result.GetParameterValue(13),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Name overrides the VB parameter names so the call binds to the procedure's PA, PV and PAExp
	''' parameters. dateLimite is sent as Char(10) text rather than a DateTime, so the caller is
	''' responsible for its format.
	''' </summary>
	<FunctionAttribute(Name:="dbo.AddLigneLivr")> _
	Public Function AddLigneLivr(<Parameter(DbType:="Int")> ByVal idLivr As System.Nullable(Of Integer), <Parameter(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Parameter(DbType:="Decimal(9,2)")> ByVal qte As System.Nullable(Of Decimal), <Parameter(Name:="PA", DbType:="Decimal(19,2)")> ByVal pA As System.Nullable(Of Decimal), <Parameter(Name:="PV", DbType:="Decimal(19,2)")> ByVal pV As System.Nullable(Of Decimal), <Parameter(Name:="PAExp", DbType:="Decimal(19,2)")> ByVal pAExp As System.Nullable(Of Decimal), <Parameter(DbType:="VarChar(50)")> ByVal lot As String, <Parameter(DbType:="Char(10)")> ByVal dateLimite As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idLivr, idArt, qte, pA, pV, pAExp, lot, dateLimite)
		Return CType(result.ReturnValue,Integer)
	End Function

	<FunctionAttribute(Name:="dbo.UpdateLignesBCFromBL")> _
	Public Function UpdateLignesBCFromBL(<Parameter(DbType:="Int")> ByVal idBL As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idBL)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Each Bit flag is nullable; Nothing reaches the procedure as NULL, and how NULL is treated is
	''' up to the procedure.
	''' </summary>
	<FunctionAttribute(Name:="dbo.AddStockFromBL")> _
	Public Function AddStockFromBL(<Parameter(DbType:="Int")> ByVal idBL As System.Nullable(Of Integer), <Parameter(DbType:="Bit")> ByVal sortieStock As System.Nullable(Of Boolean), <Parameter(DbType:="Bit")> ByVal applyMagDest As System.Nullable(Of Boolean), <Parameter(DbType:="Bit")> ByVal updatePA As System.Nullable(Of Boolean), <Parameter(DbType:="Bit")> ByVal updateDernierPA As System.Nullable(Of Boolean)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idBL, sortieStock, applyMagDest, updatePA, updateDernierPA)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Takes two delivery note ids, idBL and idBL2, passed in that order after the two flags.
	''' </summary>
	<FunctionAttribute(Name:="dbo.AddStatAFromBL")> _
	Public Function AddStatAFromBL(<Parameter(DbType:="Int")> ByVal idBL As System.Nullable(Of Integer), <Parameter(DbType:="Bit")> ByVal sortieStock As System.Nullable(Of Boolean), <Parameter(DbType:="Bit")> ByVal applyMagDest As System.Nullable(Of Boolean), <Parameter(DbType:="Int")> ByVal idBL2 As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idBL, sortieStock, applyMagDest, idBL2)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' id is read back from position 3, the fourth and last parameter, once the procedure has run.
	''' </summary>
	<FunctionAttribute(Name:="dbo.InventLogCreate")> _
	Public Function InventLogCreate(<Parameter(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Parameter(DbType:="DateTime")> ByVal dateOp As System.Nullable(Of Date), <Parameter(DbType:="VarChar(50)")> ByVal desc As String, <Parameter(DbType:="Int")> ByRef id As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idMag, dateOp, desc, id)
		' The caller's id is overwritten with whatever the output parameter holds, including
		' Nothing if the procedure returns NULL.
		id = CType(result.GetParameterValue(3),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Every argument is passed straight through as a nullable value, so a missing article or log
	''' id reaches the procedure as NULL rather than being rejected here.
	''' </summary>
	<FunctionAttribute(Name:="dbo.InventUpdateStock")> _
	Public Function InventUpdateStock(<Parameter(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Parameter(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Parameter(DbType:="Decimal(19,2)")> ByVal ecart As System.Nullable(Of Decimal), <Parameter(DbType:="Int")> ByVal idLog As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idMag, idArt, ecart, idLog)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' The line id is a BigInt (Long), unlike the Int ids used for delivery notes elsewhere in this
	''' class.
	''' </summary>
	<FunctionAttribute(Name:="dbo.UpdateLigneBL")> _
	Public Function UpdateLigneBL(<Parameter(DbType:="BigInt")> ByVal id As System.Nullable(Of Long), <Parameter(DbType:="Decimal(9,2)")> ByVal quantite As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(19,2)")> ByVal prixAchat As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(19,2)")> ByVal prixVente As System.Nullable(Of Decimal)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), id, quantite, prixAchat, prixVente)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Receives both the previous quantity and purchase price and the new ones, so the caller must
	''' read a line's old values before changing it and pass both sets.
	''' </summary>
	<FunctionAttribute(Name:="dbo.UpdateStockFromLigneBon")> _
	Public Function UpdateStockFromLigneBon(<Parameter(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Parameter(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Parameter(DbType:="Decimal(9,2)")> ByVal ancienneQte As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(19,2)")> ByVal ancienPA As System.Nullable(Of Decimal), <Parameter(DbType:="Decimal(9,2)")> ByVal qte As System.Nullable(Of Decimal), <Parameter(Name:="PA", DbType:="Decimal(19,2)")> ByVal pA As System.Nullable(Of Decimal)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idArt, idMag, ancienneQte, ancienPA, qte, pA)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Takes only the delivery note id; everything it removes is chosen inside the procedure.
	''' </summary>
	<FunctionAttribute(Name:="dbo.DeleteStatFromBL")> _
	Public Function DeleteStatFromBL(<Parameter(DbType:="Int")> ByVal idBL As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idBL)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' Like DeleteStatFromBL, sends one delivery note id and returns the procedure's RETURN value.
	''' </summary>
	<FunctionAttribute(Name:="dbo.ValidateRetro")> _
	Public Function ValidateRetro(<Parameter(DbType:="Int")> ByVal idBL As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), idBL)
		Return CType(result.ReturnValue,Integer)
	End Function

	''' <summary>
	''' num is an input/output parameter, so the caller's value goes in and the procedure's value
	''' comes back in the same variable.
	''' </summary>
	<FunctionAttribute(Name:="dbo.GetNumBon")> _
	Public Function GetNumBon(<Parameter(DbType:="TinyInt")> ByVal type As System.Nullable(Of Byte), <Parameter(DbType:="Int")> ByVal idSrc As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByVal idDest As System.Nullable(Of Integer), <Parameter(DbType:="Int")> ByRef num As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,System.Reflection.MethodInfo), type, idSrc, idDest, num)
		' Position 3 is num, the fourth parameter; whatever the output parameter holds after the
		' call replaces the caller's value.
		num = CType(result.GetParameterValue(3),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
    End Class

End Namespace
