' Shared helpers for the rest of the program. They cover regex-based code normalization, a temp
' working folder with B2B and B2C subfolders, and name/value options stored in the Version table.
' They also log operations and convert between the two configured depot ids and the names "B2C"
' and "B2B". Every database helper opens and disposes its own data context on gCxString, so each
' call is a separate unit of work.
Imports System.IO

Public Module Utils

    Public Function CleanupMultilineStr(ByVal str As String) As String
        ' Only the CRLF pair becomes <br>; a lone LF or CR is kept as is.
        Return str.Replace(";", " ").Replace(vbCrLf, "<br>")
    End Function
    Public Function NormalizeStrMAN(ByVal str As String) As String
        ' The input is uppercased before matching, so lowercase letters survive. Every other
        ' disallowed character becomes a hyphen, e.g. "ab c/1" gives "AB-C-1".
        Dim pattern As String = "[^A-Z0-9\-\.]"
        Return System.Text.RegularExpressions.Regex.Replace(str.ToUpper, pattern, "-")
    End Function
    Public Function NormalizeStrMANDiese(ByVal str As String) As String
        ' This is the same as NormalizeStrMAN, except that '#' is also kept.
        Dim pattern As String = "[^A-Z0-9#\-\.]"
        Return System.Text.RegularExpressions.Regex.Replace(str.ToUpper, pattern, "-")
    End Function
    Public Function NormalizeStrMAN2(ByVal str As String) As String
        ' This version also keeps '/', '+', '*' and '_'.
        Dim pattern As String = "[^A-Z0-9\-\.\/\+\*_]"
        Return System.Text.RegularExpressions.Regex.Replace(str.ToUpper, pattern, "-")
    End Function

    Public Function GetTmpDir() As String
        Dim dir = Path.Combine(Path.GetTempPath, "BrironexData")
        ' CreateDirectory builds any missing parents and does nothing when the folder exists, so
        ' repeated calls are harmless.
        Directory.CreateDirectory(String.Format("{0}\B2B", dir))
        Directory.CreateDirectory(String.Format("{0}\B2C", dir))
        Return dir
    End Function

    Public Function GetOption(ByVal optionName As String) As String
        Using db = New dcCCBrironexDataContext(gCxString)
            ' Returns Nothing when no row has this name.
            Dim opt = db.Version.FirstOrDefault(Function(f) f.nom = optionName)
            If opt IsNot Nothing Then
                Return opt.version
            End If
        End Using
        Return Nothing
    End Function

    Public Sub SaveOption(ByVal optionName As String, ByVal optionValue As String)
        Using db = New dcCCBrironexDataContext(gCxString)
            Dim opt = db.Version.FirstOrDefault(Function(f) f.nom = optionName)
            ' Acts as an upsert: a missing name is inserted and an existing one is overwritten.
            If opt Is Nothing Then
                opt = New Version() With {.nom = optionName, .version = optionValue}
                db.Version.InsertOnSubmit(opt)
            Else
                opt.version = optionValue
            End If
            db.SubmitChanges()
        End Using
    End Sub

    Public Sub LogOperation(ByVal success As Boolean, ByVal idMag As String, ByVal logStr As String, ByVal montant As Decimal, ByVal quantite As Decimal)
        Using ctx As New dcCCBrironexDataContext(gCxString)
            ' CInt converts the string id, so a non-numeric idMag throws here. The success flag
            ' only selects the status label.
            ctx.LogOperation(CInt(idMag), 2, logStr, montant, quantite, 0, 9, If(success, "Azure-Succés", "Azure-Échec"), False, False)
        End Using
    End Sub
    
    Public Function MagToDepotName(ByVal idMag As Integer) As String
        ' If both configured ids were equal, "B2C" would be returned, because it is tested first.
        If idMag = gConfig.IdDepotInternet Then
            Return "B2C"
        ElseIf idMag = gConfig.IdDepotMagasins Then
            Return "B2B"
        Else
            Throw New Exception(String.Format("Dépôt inconnu {0}", idMag))
        End If
    End Function

    Public Function DepotNameToMag(ByVal name As String) As Integer
        If name = "B2C" Then
            Return gConfig.IdDepotInternet
        ElseIf name = "B2B" Then
            Return gConfig.IdDepotMagasins
        Else
            Throw New Exception(String.Format("Dépôt inconnu {0}", name))
        End If
    End Function

    Public Function IsDepot(ByVal idmag As Integer) As Boolean
        Return idmag = gConfig.IdDepotInternet Or idmag = gConfig.IdDepotMagasins
    End Function

    Public Function StrToDate(ByVal dateStr As String) As DateTime
        ' A 15-character input loses its last character and is parsed as the 14-character form.
        ' Any other length apart from 8 or 14 throws below.
        If dateStr.Length = 15 Then dateStr = dateStr.Substring(0, 14)
        If dateStr.Length = 8 Then Return DateTime.ParseExact(dateStr, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        If dateStr.Length = 14 Then Return DateTime.ParseExact(dateStr, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        Throw New Exception(String.Format("Date invalide: {0}", dateStr))
    End Function

End Module
