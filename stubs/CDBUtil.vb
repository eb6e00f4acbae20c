' Stand-in for the maker's POSMySQL library (not to be had): runs the report's SQL through
' MySql.Data on the caller's open connection, which it leaves open.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Dim result As New DataTable
            Using adapter As New MySqlDataAdapter(sql, conn)
                adapter.Fill(result)
            End Using
            Return result
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection) As Integer
            Using command As New MySqlCommand(sql, conn)
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
