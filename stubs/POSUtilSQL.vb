' Stand-in for the maker's POSDBSQLFront library (not to be had): the two database look-ups
' that the report code calls.
Imports POSMySQL.POSControl

Namespace POSDBSQLFront
    Public Class POSUtilSQL
        Public Shared Function IsTableExist(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal tableName As String) As Boolean
            Using command As New MySqlCommand("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @name", conn)
                command.Parameters.AddWithValue("@name", tableName)
                Return CInt(command.ExecuteScalar()) > 0
            End Using
        End Function

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As Date
            Return CDate(dbUtil.List("SELECT NOW() AS CurDateTime", conn).Rows(0)("CurDateTime"))
        End Function
    End Class
End Namespace
