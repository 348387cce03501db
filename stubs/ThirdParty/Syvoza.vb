' Stand-in for the outside helper library Syvoza, which can't be had here: only the two members
' that DataOperations calls.
Namespace Syvoza.slTools

    Public Class cTools

        ''' <summary>
        ''' The text before the first occurrence of separator, or the whole text when it is absent.
        ''' </summary>
        Public Shared Function SubstringBeforeFirst(ByVal text As String, ByVal separator As String) As String
            Dim pos = text.IndexOf(separator, StringComparison.Ordinal)
            Return If(pos < 0, text, text.Substring(0, pos))
        End Function

        ''' <summary>
        ''' The text after the first occurrence of separator, or "" when it is absent.
        ''' </summary>
        Public Shared Function SubstringAfterFirst(ByVal text As String, ByVal separator As String) As String
            Dim pos = text.IndexOf(separator, StringComparison.Ordinal)
            Return If(pos < 0, "", text.Substring(pos + separator.Length))
        End Function

    End Class

End Namespace
