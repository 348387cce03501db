' Downloads text files from the B2B and B2C FTP folders into a timestamped temporary directory and
' routes each one by its filename prefix to a handler. Most handlers read block files, in which
' each "E" header line is followed by "L" detail lines. They use these blocks to create delivery
' notes or internal delivery notes, record inventory movements, or check off return notes. The
' "Stock_" handler instead compares reported quantities with the depot's theoretical stock. Every
' handler runs its database work in its own TransactionScope and then writes lastResultIsSuccess.
' StartDepot reads that flag to move the remote file to Archives or Erreurs, and Start uploads the
' accumulated log once both depots are done.
Imports DataOperations.DataAccess
Imports System.IO
Imports System.Transactions
Imports Syvoza

Public Class BrironexImport
    Inherits BaseOperation

    ''' <summary>
    ''' Set by StartDepot from the depot name before any file of that depot is processed. Every
    ''' handler checks the order's idMag, or the return's idFourn, against this value and logs under
    ''' it.
    ''' </summary>
    Public idCurrentDepot As Integer = 0
    ''' <summary>
    ''' Outcome of the most recent handler call. HandleImportFile reads it to stop after a failing
    ''' block, and StartDepot reads it to choose the archive folder. It is never reset between
    ''' files, so a file that triggers no handler keeps the previous file's value.
    ''' </summary>
    Private lastResultIsSuccess As Boolean = True
    ''' <summary>
    ''' Running AND of lastResultIsSuccess over every processed file of both depots. Once false it
    ''' stays false for the run, and Start uses it to pick the FTP log folder.
    ''' </summary>
    Public globalResultIsSuccess As Boolean = True

    'Délai transaction (TRANSACTION_TIMEOUT_MINUTES) de 2 min. par défaut
    Private _TRANSACTION_TIMEOUT_MINUTES As Double = 2
    ''' <summary>
    ''' Applied only to the TransactionScope in UpdateStock and Inventaire. CreateBL, CreateBLI and
    ''' PointageBLIRetour construct their scopes without options, so they get the default
    ''' transaction timeout.
    ''' </summary>
    Public Property TRANSACTION_TIMEOUT_MINUTES As Double
        Get
            Return _TRANSACTION_TIMEOUT_MINUTES
        End Get
        Set(value As Double)
            _TRANSACTION_TIMEOUT_MINUTES = value
        End Set
    End Property

    ''' <summary>
    ''' Runs B2B strictly before B2C, and both share one timestamped temporary root. idCurrentDepot
    ''' and the log therefore carry over from the first depot to the second.
    ''' </summary>
    Public Sub Start()
        ' A timestamp down to the second names both the temporary folder and the log file, so two
        ' runs started in different seconds never share files.
        Dim now = String.Format("{0:yyyyMMddHHmmss}", DateTime.Now)
        Dim tmpDir = String.Format("{0}\{1}", GetTmpDir(), now)

        StartDepot("B2B", tmpDir)
        ' The empty entry only separates the B2C section from the B2B section in the written log.
        AddLog("", "")
        StartDepot("B2C", tmpDir)
        ' Chemin du log
        Dim logpath = String.Format("{0}\log_{1}.txt", GetTmpDir(), now)
        ' Ecriture dans le fichier ...
        File.WriteAllText(logpath, log)
        Dim msg = ""
        ' The log goes to Logs under the FTP download directory, or to Logs/Success when no
        ' processed file in either depot failed.
        Dim ftpDir = String.Format("{0}/Logs", def.gConfig.FTPDownloadDirectory)
        If globalResultIsSuccess Then ftpDir = String.Format("{0}/Success", ftpDir)
        FTPOperations.Upload(logpath, ftpDir, msg)

        ' On supprime uniquement le dossier tmp si aucun fichier n'y est stocké.
        If Directory.GetFiles(tmpDir, "*.*", SearchOption.AllDirectories).Length = 0 Then
            ' Processed files are not removed locally. The folder is therefore deleted only when
            ' neither depot downloaded anything, and the recursive delete also removes the empty
            ' B2B and B2C subfolders. Any error during deletion is ignored.
            Try
                Directory.Delete(tmpDir, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub StartDepot(nameDepot As String, localDir As String)
        ' Import fichier
        AddLog(StrDup(64, "-"), "")
        AddLog($"Import fichier {nameDepot}", "")
        ' Resolves the depot identifier first, because every handler compares database rows
        ' against idCurrentDepot.
        idCurrentDepot = DepotNameToMag(nameDepot)

        ' Each depot gets its own subfolder, for example <tmp>\B2B. As a result, files with the
        ' same name in both depots do not overwrite each other.
        localDir = $"{localDir}\{nameDepot}"
        System.IO.Directory.CreateDirectory(localDir)

        Dim remotePath = String.Format("{0}/{1}", def.gConfig.FTPDownloadDirectory, nameDepot)

        ' When the download reports failure, nothing is processed for this depot. Otherwise every
        ' file in the local folder is processed, not only those matching the *.txt pattern.
        If FTPOperations.DownloadFiles(localDir, remotePath, "*.txt", log) Then
            ' Fichier importés, on traite ...
            Dim files = Directory.GetFiles(localDir)

            For Each fichier In files
                ' A False return means the prefix is deliberately ignored. Such a file stays in
                ' the remote folder and does not affect globalResultIsSuccess.
                If ProcessFile(fichier) Then
                    globalResultIsSuccess = globalResultIsSuccess And lastResultIsSuccess
                    If lastResultIsSuccess Then
                        ' The remote path is rebuilt from the local file name, so this relies on
                        ' the download keeping the remote name unchanged.
                        FTPOperations.Move($"{remotePath}/{Path.GetFileName(fichier)}", $"{remotePath}/Archives/{Path.GetFileName(fichier)}", log)
                    Else
                        FTPOperations.Move($"{remotePath}/{Path.GetFileName(fichier)}", $"{remotePath}/Erreurs/{Path.GetFileName(fichier)}", log)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches prefixes with a case-sensitive StartsWith, in this order; "RcpRet" has no
    ''' underscore, unlike the others. The function returns True both for handled files and for
    ''' unknown prefixes. An unknown prefix is marked as a failure, so the file goes to Erreurs.
    ''' </summary>
    Public Function ProcessFile(filename As String) As Boolean
        Dim file As String = IO.Path.GetFileName(filename)

        If file.StartsWith("Recep_") Then ' CreateBL
            AddLog($"Réception de commande. Fichier {file}", "")
            ' Recep_ files hold order receptions. Each header block becomes one delivery note.
            HandleImportFile(filename, AddressOf CreateBL)
        ElseIf file.StartsWith("Sort_") Then 'CreateBLI 
            AddLog($"Réception de commande interne. Fichier {file}", "")
            HandleImportFile(filename, AddressOf CreateBLI)
        ElseIf file.StartsWith("Stock_") Then
            AddLog($"Ajustement de stock. Fichier {file}", "")
            ' Stock_ files have no header blocks, so they are read line by line rather than
            ' through HandleImportFile.
            UpdateStock(filename)
        ElseIf file.StartsWith("Mvtinv_") Then
            AddLog($"Mouvement d'inventaire. Fichier {file}", "")
            HandleImportFile(filename, AddressOf Inventaire)
        ElseIf file.StartsWith("RcpRet") Then ' pointage BLI Retour
            AddLog($"Confirmation retour. Fichier {file}", "")
            HandleImportFile(filename, AddressOf PointageBLIRetour)
        ElseIf file.StartsWith("Art_") OrElse file.StartsWith("ConfSort_") OrElse file.StartsWith("Recep_") OrElse file.StartsWith("Appro_") Then
            Return False
        Else
            ' An unrecognised prefix is recorded as a failed operation without opening the file.
            LogOperation(False, idCurrentDepot, $"Préfixe de fichier inconnu pour {file}", 0, 0)
            lastResultIsSuccess = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Lecture du fichier.
    ''' A chaque entête trouvé on met à jour le BL ou BR correspondant.
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="trigger"></param>
    Private Sub HandleImportFile(filename As String, trigger As Action(Of String, String, List(Of String)))

        Dim line As String
        Dim entete As String = Nothing
        ' Lines are grouped into blocks. For the sequence E1, L, L, E2, L, the trigger is called
        ' with E1 and two lines when E2 is read, then with E2 and one line after the loop ends.
        Dim lignesBloc As New List(Of String)()

        Using sr As New StreamReader(filename)
            Do While sr.Peek() >= 0
                line = sr.ReadLine()

                If line.StartsWith("E") Then
                    ' A header with no detail lines is silently replaced by the next one, and the
                    ' handler is never called for it. Lines before the first header are collected
                    ' but are only passed on if a header precedes them.
                    If entete IsNot Nothing AndAlso lignesBloc.Count > 0 Then
                        trigger(filename, entete, lignesBloc)
                        ' Processing stops at the first failing block. Earlier blocks were already
                        ' committed in their own transactions and stay in place. The Return still
                        ' disposes the reader through the Using block.
                        If Not lastResultIsSuccess Then Return
                        ' The same list instance is reused for every block, so a handler must not
                        ' keep a reference to it after returning.
                        lignesBloc.Clear()
                    End If
                    entete = line
                ElseIf line.StartsWith("L") Then
                    lignesBloc.Add(line)
                Else
                    'La ligne ne commence pas par E ou L
                End If
            Loop

            ' Flushes the last block, which has no following header to trigger it. Its result is
            ' left in lastResultIsSuccess for StartDepot.
            If entete IsNot Nothing AndAlso lignesBloc.Count > 0 Then
                trigger(filename, entete, lignesBloc)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' lignesBloc() :
    '''  Champ0 : "L"
    '''  Champ1 : N° ligne BC
    '''  Champ2 : EAN (ou "" si externe)
    '''  Champ3 : Référence article
    '''  Champ4 : Référence article Fournisseur
    '''  Champ5 : Code article (si externe alors ce champ = Référence article fournisseur)
    '''  Champ6 : 
    '''  Champ7 : 
    '''  Champ8 : Libellé
    '''  Champ9 : Prix HT (centimes)
    '''  Champ10 :  'N° lot article suivi
    '''  Champ11 : Date péremption article suivi
    '''  Champ12 :  Date Fabrication article suivi
    '''  Champ13 : Bloc sérialisé : No série ; Date Péremption ; Date Fabrication ; GUID
    '''  Champ14 : Bloc sérialisé :No série_Pere ; No_Série_Fils ; GUID
    '''  Champ15 : true /false 
    '''  Champ16 : Date livraison
    '''  Champ17 : Prix unitaire.
    '''  Champ18 : 
    '''  Champ19 : Texte canceled Réponse. Sous la forme d'un bloc. (voir si bloc simple si ajout d'info nécessaire).
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="entete"></param>
    ''' <param name="lignesBloc"></param>
    Private Sub CreateBL(filename As String, entete As String, lignesBloc As List(Of String))
        ' Creates one delivery note per header. The header supplies the order id in field 5, the
        ' order number in field 7, the date in field 20, and a store code pair in field 6, split
        ' at the first hyphen. Each detail line supplies the article id in field 5 and the
        ' quantity in field 25.
        Dim success As Boolean = False
        Dim msg = ""
        Using cx As New DataAccess.dcCCBrironexDataContext(def.gCxString)
            ' Every database call below joins this scope. Leaving through Exit Try or an exception
            ' skips Complete, so disposing the scope rolls back everything, including the delivery
            ' note header.
            Using trans As New TransactionScope()
                Try
                    Dim blId As Integer
                    Dim champs = entete.Split(";")
                    ' A non-numeric or missing field throws here and is caught below, which marks
                    ' the whole block as failed.
                    Dim idBC As Integer = CInt(champs(5))
                    Dim numCommande As String = champs(7)
                    Dim dateRetro As Date = StrToDate(champs(20))
                    Dim codemagasin As String = slTools.cTools.SubstringBeforeFirst(champs(6), "-")
                    Dim codemagasinBrironex As String = slTools.cTools.SubstringAfterFirst(champs(6), "-")

                    ' Recherche du BC
                    Dim resCommande = (From x As Commande In cx.Commande
                                       Where x.id = idBC
                                       Select x).FirstOrDefault
                    If resCommande Is Nothing Then
                        msg = $"Bon de commande {idBC} de {codemagasinBrironex} introuvable"
                        AddError(msg)
                        ' Exit Try leaves success False. The block is therefore logged as failed,
                        ' and HandleImportFile stops reading the file.
                        Exit Try ' on termine
                    ElseIf resCommande.idMag <> idCurrentDepot Then
                        msg = $"Bon de commande {idBC}. Le magasin {idCurrentDepot} ne correspond pas à celui du bon {resCommande.idMag}"
                        AddError(msg)
                        Exit Try ' on termine
                    End If

                    ' blId is filled through the last argument, and all later inserts and
                    ' aggregations use it as the delivery note key.
                    cx.AddBL(1, idCurrentDepot, codemagasin, numCommande, dateRetro.ToShortDateString, True, Nothing, idBC, 0, 0, 1, "", False, blId)

                    ' Pour retrouver le prix de vente. Dico des articles du BC
                    Dim lignesCom As IDictionary(Of Long, LigneCom) = (From lc As LigneCom In cx.LigneCom
                                    Where lc.idCom = idBC
                                    Select lc).ToDictionary(Function(x) x.idArt, Function(y) y)
                    Dim nbrArtTotalEnregistres As Integer = 0
                    Dim montantTotal As Double = 0.0  ' Somme ht = montantPrixAchat
                    Dim liste As String() = Nothing
                    Dim quantite As Integer
                    Dim l As String
                    Dim idArt As Long
                    ' on importe les lignes 
                    For Each l In lignesBloc
                        liste = l.Split(";")
                        'id article
                        idArt = CLng(liste(5))
                        'quantite
                        quantite = CInt(liste(25))
                        ' Prices come from the order line. For example, quantity 3 at prixAchat
                        ' 2.5 adds 3 to the article count and 7.5 to montantTotal.
                        If lignesCom.ContainsKey(idArt) Then
                            Dim f = lignesCom(idArt)
                            cx.AddLigneLivr(blId, idArt, quantite, f.prixAchat, f.prixVente, f.prixAchatExpediteur, Nothing, Nothing)
                            nbrArtTotalEnregistres += quantite
                            montantTotal += (quantite * f.prixAchat)
                        Else
                            ' L'article n'est pas dans le BC
                            AddWarning($"L'article {idArt} (quantité {quantite}) n'est pas dans le BC {idBC}.")
                            ' on prend ses infos dans le StockMag
                            Dim pxs = (From s In cx.StockMags Where s.idMag = Me.idCurrentDepot And s.idArt = idArt
                                       Select New With {.pxv = s.prixVente, .dpa = s.Article.dernierPA}).First
                            cx.StockMags.Where(Function(s) s.idArt = idArt And s.idMag = idCurrentDepot).First()
                            ' When the depot has no StockMag row for the article, the First in the
                            ' query above throws and the block rolls back. Otherwise the article's
                            ' dernierPA serves as both the purchase price and the sender purchase
                            ' price.
                            cx.AddLigneLivr(blId, idArt, quantite, pxs.dpa, pxs.pxv, pxs.dpa, Nothing, Nothing)
                            nbrArtTotalEnregistres += quantite
                            montantTotal += (quantite * pxs.dpa) ' prix d'achat car pas de PVX de l'art dans le BC
                        End If
                    Next
                    ' Runs only after all lines are inserted, because the order-line update, stock
                    ' and statistics calls all work from the delivery note's lines.
                    cx.UpdateLignesBCFromBL(blId)

                    cx.AddStockFromBL(blId, False, False, True, True)
                    cx.AddStatAFromBL(blId, False, False, -1)

                    msg = $"Création du bon de livraison de commande N° {numCommande} ({codemagasinBrironex}) du {dateRetro:d}"

                    ' Records the purchase-price total and the article count that the line loop
                    ' accumulated.
                    cx.LogOperation(idCurrentDepot, 1, msg, montantTotal, nbrArtTotalEnregistres, blId, 1, "Azure", True, True)
                    AddLog(msg & $" ({blId})", "")

                    trans.Complete()
                    success = True
                Catch ex As Exception
                    ' The message holds the full exception text, including the stack, and is
                    ' reused in the final LogOperation call.
                    msg = $"opération échouée: {ex.ToString}"
                    AddError(msg)
                End Try
            End Using
        End Using
        ' Log opération
        LogOperation(success, idCurrentDepot, msg & $". Fichier {Path.GetFileName(filename)}", 0, 0)
        ' Pour statitique
        lastResultIsSuccess = success
    End Sub

    ''' <summary>
    ''' Creates an internal delivery note. Unlike CreateBL, detail lines come from fields 3
    ''' (article) and 7 (quantity), and an article missing from the internal order is skipped rather
    ''' than priced from stock.
    ''' </summary>
    Private Sub CreateBLI(filename As String, entete As String, lignesBloc As List(Of String))
        Dim champs As String()
        Dim success As Boolean = False
        Dim msg = ""
        Dim idArt As Long
        Dim quantite As Integer
        ' Cumul des quantités par article
        Dim dico As New Dictionary(Of Long, Integer)
        ' Quantities are summed per article before any database access. Two lines for article 42
        ' with quantities 2 and 5 become one delivery line of 7. This loop runs outside the Try,
        ' so a malformed line raises out of CreateBLI instead of being logged by its own error
        ' handling.
        For Each ligne In lignesBloc
            champs = ligne.Split(";")
            idArt = CLng(champs(3))
            quantite = CInt(champs(7))
            If dico.ContainsKey(idArt) Then
                dico(idArt) += quantite
            Else
                dico.Add(idArt, quantite)
            End If
        Next

        Using cx As New DataAccess.dcCCBrironexDataContext(def.gCxString)
            Using trans As New TransactionScope()
                Try
                    champs = entete.Split(";")
                    ' Only the part before the first hyphen is kept, so a value of "123-4" gives
                    ' order 123.
                    Dim idBC As Integer = CInt(champs(3).Split("-")(0))
                    ' Only the first eight characters of field 10 are passed to StrToDate. A
                    ' shorter field makes Substring throw, and the block fails.
                    Dim dateBC As Date = StrToDate(champs(10).Substring(0, 8))

                    ' Recherche du BC interne
                    Dim resCommande = (From x As Commande In cx.Commande
                                       Where x.id = idBC
                                       Select x).FirstOrDefault
                    If resCommande Is Nothing Then
                        msg = $"Bon de commande interne {idBC} introuvable"
                        AddError(msg)
                        Exit Try ' on termine
                    ElseIf resCommande.idMag <> idCurrentDepot Then
                        msg = $"Bon de commande interne {idBC}. Le magasin {idCurrentDepot} ne correspond pas à celui du bon {resCommande.idMag}"
                        AddError(msg)
                        Exit Try ' on termine
                    End If

                    Dim numBon As Integer
                    ' numBon is filled through the last argument and then becomes the delivery
                    ' note number as text.
                    cx.GetNumBon(1, idCurrentDepot, resCommande.idFourn, numBon)
                    Dim numBL As String = CStr(numBon)

                    Dim blId As Integer
                    ' The order's idFourn is passed where CreateBL passes the store code from the
                    ' header.
                    cx.AddBL(3, idCurrentDepot, resCommande.idFourn, numBL, dateBC.ToShortDateString, False, Nothing, idBC, 0, 0, 1, "", False, blId)

                    ' Dico des articles du BC interne
                    Dim lignesCom As IDictionary(Of Long, LigneCom) = (From lc As LigneCom In cx.LigneCom
                                    Where lc.idCom = idBC
                                    Select lc).ToDictionary(Function(x) x.idArt, Function(y) y)
                    Dim nbrArtTotalEnregistres As Integer = 0
                    Dim montantTotal As Double = 0.0
                    ' on importe les lignes 
                    For Each kvp As KeyValuePair(Of Long, Integer) In dico
                        idArt = kvp.Key
                        quantite = kvp.Value
                        If Not lignesCom.ContainsKey(idArt) Then
                            AddWarning($"L'article {idArt} (quantité {quantite}) n'est pas dans le BCI {idBC} et n'a PAS été pris en compte.")
                        Else
                            Dim f = lignesCom(idArt)
                            cx.AddLigneLivr(blId, idArt, quantite, f.prixAchat, f.prixVente, f.prixAchatExpediteur, Nothing, Nothing)
                            nbrArtTotalEnregistres += quantite
                            montantTotal += (quantite * f.prixAchat)
                        End If
                    Next
                    cx.UpdateLignesBCFromBL(blId)

                    ' These flags differ from those in CreateBL. The two kinds of note therefore
                    ' update stock and statistics differently, through the same procedures.
                    cx.AddStockFromBL(blId, True, False, False, False)
                    cx.AddStatAFromBL(blId, True, False, -1)

                    msg = $"Création du bon de livraison de commande interne N° {numBL} du {dateBC:d}"

                    cx.LogOperation(idCurrentDepot, 1, msg, montantTotal, nbrArtTotalEnregistres, blId, 1, "Azure", True, True)
                    AddLog(msg & $" ({blId})", "")

                    trans.Complete()
                    success = True
                Catch ex As Exception
                    msg = $"opération échouée: {ex.ToString}"
                    AddError(msg)
                End Try
            End Using
        End Using
        ' Log opération
        LogOperation(success, idCurrentDepot, msg & $". Fichier {Path.GetFileName(filename)}", 0, 0)
        ' Pour statitique
        lastResultIsSuccess = success
    End Sub

    ''' <summary>
    ''' Pointage du BLIRetour. Récupération du fichier RCPRet a voir avec la gestion de stock. closebl, decrementation auto.
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="entete"></param>
    ''' <param name="lignesBloc"></param>
    Private Sub PointageBLIRetour(filename As String, entete As String, lignesBloc As List(Of String))
        ' Checks off a return note. Only lines whose received quantity differs from the planned
        ' quantity are changed, and the note is then closed, whether or not anything changed.
        Dim success As Boolean = False
        Dim msg = ""

        Using cx As New DataAccess.dcCCBrironexDataContext(def.gCxString)
            Using trans As New TransactionScope()

                Try
                    Dim champs = entete.Split(";")

                    Dim idBLI As Integer = CInt(champs(5))
                    Dim numCommande As String = champs(7)
                    Dim dateRetro As Date = StrToDate(champs(20))
                    Dim codemagasin As String = slTools.cTools.SubstringBeforeFirst(champs(6), "-")
                    Dim codemagasinBrironex As String = slTools.cTools.SubstringAfterFirst(champs(6), "-")

                    ' Recherche du BLI
                    Dim resBLI = (From x As LivraisonRetour In cx.LivraisonRetour
                                       Where x.id = idBLI
                                       Select x).FirstOrDefault
                    If resBLI Is Nothing Then
                        msg = $"Bon de livraison interne {idBLI} de {codemagasinBrironex} vers depot introuvable"
                        AddError(msg)
                        Exit Try
                    ElseIf resBLI.idFourn <> idCurrentDepot Then
                        msg = $"Bon de livraison {idBLI}. Le dépôt {idCurrentDepot} ne correspond pas à celui du bon {resBLI.idFourn}"
                        AddError(msg)
                        Exit Try
                    End If

                    ' Les lignes du BL
                    Dim lignesBLi As IDictionary(Of Long, LigneLivr) = (From ll In cx.LigneLivr
                                                                        Where ll.idLivr = idBLI
                                                                        Select ll).
                                                                        ToDictionary(Function(x) x.idArt, Function(y) y)
                    Dim hasChanged As Boolean = False
                    Dim idArt As Long
                    Dim quantite As Integer
                    ' on met a jour les lignes 
                    For Each line In lignesBloc
                        Dim champ = line.Split(";")
                        'id article
                        idArt = CLng(champ(5))
                        'quantite
                        quantite = CInt(champ(25))

                        If lignesBLi.ContainsKey(idArt) Then
                            ' On vérifie la quantité retournée
                            Dim lgn = lignesBLi(idArt)
                            ' For example, with 10 planned and 8 received, the line is set to 8.
                            ' The stock call is then given -10 and -8, and a warning records both
                            ' values. Lines whose quantities match are left untouched, and so are
                            ' note lines absent from the file.
                            If lgn.quantite <> quantite Then
                                hasChanged = True
                                ' On met à jour la quantite dans la ligne et le stock
                                cx.UpdateLigneBL(lgn.id, quantite, lgn.prixAchat, lgn.prixVente) ' cela met à jour la la quantité et prix dans le BL
                                'On met a jour le stock en fonction de la quantité retourné
                                cx.UpdateStockFromLigneBon(idArt, CInt(codemagasin), -lgn.quantite, 1, -quantite, 1)
                                AddWarning($"Ajustement de stock de l'article {idArt}. Prévu: {lgn.quantite}. Reçu: {quantite}")
                            End If
                        Else
                            ' L'article n'est pas dans le BLI, on update ni le BL ni le stock.
                            AddWarning($"Réception de l'article {idArt} (quantité {quantite}) qui n'est pas dans le BLI {idBLI}.")
                        End If

                    Next

                    ' Statistics are deleted and rebuilt only when at least one line changed. The
                    ' modification is logged under the store code, while the check-off below is
                    ' logged under the depot.
                    If hasChanged Then
                        'le bl a été modifié on rafraichit les statisiques et on log l'operation de modification
                        cx.DeleteStatFromBL(idBLI)
                        cx.AddStatAFromBL(idBLI, True, True, -1)
                        msg = $"Modification du bon de rétrocession N° {numCommande} ({codemagasinBrironex}) du {dateRetro:d} depuis RcpRet_"
                        'on log l'operation de modification
                        cx.LogOperation(codemagasin, 1, msg, 0, 0, idBLI, 1, "Azure", True, True)
                        AddLog(msg & $" ({idBLI})", "")
                    End If

                    'on cloture le bl
                    cx.ValidateRetro(idBLI)
                    'on log l'operation de pointage
                    msg = $"Pointage du bon de rétrocession N° {numCommande} ({codemagasinBrironex}) du {dateRetro:d} depuis RcpRet_"
                    'on log l'operation de pointage
                    cx.LogOperation(idCurrentDepot, 1, msg, 0, 0, idBLI, 1, "Azure", True, True)

                    trans.Complete()
                    success = True

                Catch ex As Exception
                    msg = $"opération échouée: {ex.ToString}"
                    AddError(msg)
                End Try
            End Using
        End Using

        ' Log opération
        LogOperation(success, idCurrentDepot, msg & $". Fichier {Path.GetFileName(filename)}", 0, 0)
        ' Pour statitique
        lastResultIsSuccess = success
    End Sub

    ''' <summary>
    ''' Each line holds an article id and a counted quantity separated by ";". Differences from the
    ''' theoretical stock are collected first and applied only when all lines are valid.
    ''' </summary>
    Private Sub UpdateStock(filename As String)
        Dim success As Boolean = False
        Dim msg = ""
        Dim dico As New Dictionary(Of Long, Integer)
        Using cx As New dcCCBrironexDataContext(def.gCxString)
            ' stock théorique
            Dim dicoTheoriqueStock As IDictionary(Of Long, Decimal) = (From s As StockMag In cx.StockMags
                              Where s.idMag = idCurrentDepot
                              Select New With {.id = s.idArt, .quantite = s.quantite}).ToDictionary(Function(x) x.id, Function(y) y.quantite)
            Dim idArt As Long
            Dim qteReelle As Integer
            Dim valueTheo As Integer
            Try
                Using reader = New IO.StreamReader(filename)
                    Do While reader.Peek() >= 0
                        ' nous traitons le fichier Stock_ N° Article / Ajustement (diff) + / - / 0 (pas de doublon d'article)
                        Dim line = reader.ReadLine()

                        Dim champs As String() = line.Split(";")
                        'id article
                        idArt = CLng(champs(0))
                        qteReelle = CInt(champs(1))
                        'recherche de l'article
                        If Not (dicoTheoriqueStock.ContainsKey(idArt)) Then
                            ' erreur car l'article n'est pas reférencé
                            success = False
                            ' The first unknown article aborts the whole file. No adjustment has
                            ' been written yet, because the transaction only opens after the loop.
                            msg = $"Article {idArt} introuvable dans le stock du magasin {idCurrentDepot}"
                            AddError(msg)
                            Exit Try
                        Else
                            ' on verifie si il y a un ecart entre le stock theorique et le stock reel
                            valueTheo = CInt(dicoTheoriqueStock(idArt))

                            If valueTheo <> qteReelle Then
                                ' The difference is theoretical minus counted. With 12 theoretical
                                ' and 9 counted, it stores 3. An article listed twice makes Add
                                ' throw, which fails the file.
                                dico.Add(idArt, valueTheo - qteReelle)
                            End If
                        End If
                    Loop
                End Using

                If dico.Count > 0 Then
                    ' Lancement de la transcation si on a un ajustement à faire
                    Dim transactionOptions As New System.Transactions.TransactionOptions
                    ' Uses the configurable timeout, since one inventory can hold many article
                    ' updates.
                    transactionOptions.Timeout = System.TimeSpan.FromMinutes(Me.TRANSACTION_TIMEOUT_MINUTES)

                    Using trans As New TransactionScope(TransactionScopeOption.Required, transactionOptions)
                        Dim txt = ""

                        Dim inventId As Integer

                        Dim ecart As Integer
                        Dim nbrArtTotalEnregistres As Integer = 0
                        'Création de l'inventaire 
                        cx.InventLogCreate(idCurrentDepot, DateTime.Now, $"Ajustement de stock automatique depuis {Path.GetFileName(filename)}", inventId)
                        AddLog($"Création inventaire pour ajustement ({inventId})", "")

                        For Each kvp As KeyValuePair(Of Long, Integer) In dico
                            idArt = kvp.Key
                            ecart = kvp.Value
                            ' Sums the signed differences. With differences of 3 and -1, the total
                            ' is 2, and the operation log records -2.
                            nbrArtTotalEnregistres += ecart
                            cx.InventUpdateStock(idCurrentDepot, idArt, ecart, inventId)
                            txt = $"Ajustement de stock de l'article {idArt}. Écart (théorique - réel): {ecart}"
                            AddWarning(txt)
                        Next
                        cx.LogOperation(idCurrentDepot, 1, $"Ajustement de stock automatique", 0, -nbrArtTotalEnregistres, inventId, 4, "Azure", True, False)
                        trans.Complete()
                    End Using
                End If
                ' Also reached when no line differed. Such a file counts as a success but writes
                ' no operation log entry.
                success = True
            Catch ex As Exception
                msg = $"Opération échouée: {ex.ToString}"
                AddError(msg)
            End Try
        End Using
        ' Log opération
        If Not success Then
            ' Only a failure or an actual adjustment is logged. A file matching the theoretical
            ' stock leaves no entry.
            LogOperation(False, idCurrentDepot, msg, 0, 0)
        ElseIf dico.Count > 0 Then
            LogOperation(True, idCurrentDepot, $"Ajustement de stock {Path.GetFileName(filename)}", 0, 0)
        End If
        ' Pour statitique
        lastResultIsSuccess = success
    End Sub

    ''' <summary>
    ''' Records one inventory per header block, dated from header field 4. Each line adds a signed
    ''' quantity for the article in field 2.
    ''' </summary>
    Private Sub Inventaire(filename As String, entete As String, lignesBloc As List(Of String))
        Dim success As Boolean = False
        Dim msg = ""
        Using cx As New DataAccess.dcCCBrironexDataContext(def.gCxString)
            Dim transactionOptions As New System.Transactions.TransactionOptions
            transactionOptions.Timeout = System.TimeSpan.FromMinutes(Me.TRANSACTION_TIMEOUT_MINUTES)

            ' The scope wraps the Try. Any exception therefore skips Complete and rolls back the
            ' inventory creation along with all its stock updates.
            Using trans As New TransactionScope(TransactionScopeOption.Required, transactionOptions)
                Try
                    Dim champs = entete.Split(";")

                    Dim idArt As Long
                    Dim qte As Integer
                    Dim nbrArtTotalEnregistres As Integer = 0
                    Dim inventId As Integer
                    cx.InventLogCreate(idCurrentDepot, Utils.StrToDate(champs(4)), $"Inventaire automatique (code: {champs(1)}, Motif: {champs(1)}) depuis {Path.GetFileName(filename)}", inventId)

                    AddLog($"Création inventaire ({inventId})", "")
                    For Each ligne In lignesBloc
                        champs = ligne.Split(";")
                        idArt = CLng(champs(2))
                        ' A line with "S" in field 9 adds the quantity in field 10, and any other
                        ' value subtracts it. For example, "S" with 4 gives +4, and "E" with 4
                        ' gives -4.
                        qte = If(champs(9) = "S", 1, -1) * CInt(champs(10))
                        nbrArtTotalEnregistres += qte
                        cx.InventUpdateStock(idCurrentDepot, idArt, qte, inventId)
                    Next
                    ' As in UpdateStock, the summed quantity is logged negated.
                    cx.LogOperation(idCurrentDepot, 1, "Inventaire", 0, -nbrArtTotalEnregistres, inventId, 4, "Azure", True, False)
                    trans.Complete()
                    success = True
                Catch ex As Exception
                    msg = $"opération échouée: {ex.ToString}"
                    AddError(msg)
                End Try
            End Using
        End Using
        ' Log opération
        LogOperation(success, idCurrentDepot, $"Inventaire fichier {Path.GetFileName(filename)}", 0, 0)
        ' Pour statitique
        lastResultIsSuccess = success
    End Sub

End Class
