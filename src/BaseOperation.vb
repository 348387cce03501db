Public MustInherit Class BaseOperation

    ''' <summary>
    ''' Journal de l'opération, écrit dans le fichier log par Start.
    ''' </summary>
    Public log As String = ""

    Public Sub AddLog(ByVal text As String, ByVal level As String)
        log = log & String.Format("{0}: {1}{2}", Now, If(level = "", "", level & " "), text) & vbCrLf
    End Sub

    Public Sub AddError(ByVal text As String)
        AddLog(text, "[ERROR]")
    End Sub

    Public Sub AddWarning(ByVal text As String)
        AddLog(text, "[WARNING]")
    End Sub

End Class
