' Stand-in for the maker's POSMySQL library, which can't be had here: runs the report's SQL on the
' caller's open connection through MySql.Data. Only the members the report calls are written.
Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Runs a query on the open connection and returns its rows.
        ''' </summary>
        Public Function List(ByVal sSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtResult As DataTable = New DataTable()
            Using adapter As New MySqlDataAdapter(sSQL, objCnn)
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        ''' <summary>
        ''' Runs a statement that returns no rows on the open connection.
        ''' </summary>
        Public Sub sqlExecute(ByVal sSQL As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sSQL, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
