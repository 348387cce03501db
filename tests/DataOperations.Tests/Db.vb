Imports System.Data.SqlClient

''' <summary>
''' Reads and seeds rows through the same connection string as the library.
''' </summary>
Public Module Db

    ''' <summary>
    ''' Each row is a fresh array sized to the reader's FieldCount and filled by GetValues in column
    ''' order, so callers index columns by SELECT position.
    ''' </summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Dim result As New List(Of Object())
        Using conn As New SqlConnection(def.gCxString), cmd = Command(conn, sql, values)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        ' Returns the first column of the first row, and throws when the query returns no rows.
        Return Rows(sql, values)(0)(0)
    End Function

    Public Sub Exec(sql As String, ParamArray values As Object())
        ' The connection is declared first in the Using, so it is disposed after the command.
        Using conn As New SqlConnection(def.gCxString), cmd = Command(conn, sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Command(conn As SqlConnection, sql As String, values As Object()) As SqlCommand
        conn.Open()
        Dim cmd As New SqlCommand(sql, conn)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

End Module
