' Stand-in for the maker's POSInventoryLangModule library (not to be had): screen captions
' kept in the stand-in's own table InventoryLanguageText (stubs/LanguageText.sql).
Imports POSMySQL.POSControl

Namespace POSInventoryLangModule
    Public Class POSInventoryLangModule
        ' All captions of one screen of one module, in every language.
        Public Shared Function GetLanguageDataTable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal moduleID As Integer, ByVal screenID As Integer) As DataTable
            Dim result As New DataTable
            Using adapter As New MySqlDataAdapter("SELECT LangID, TextID, TextValue FROM InventoryLanguageText WHERE ModuleID = @module AND ScreenID = @screen", conn)
                adapter.SelectCommand.Parameters.AddWithValue("@module", moduleID)
                adapter.SelectCommand.Parameters.AddWithValue("@screen", screenID)
                adapter.Fill(result)
            End Using
            Return result
        End Function

        Public Shared Function GetLanguageText(ByVal dtLanguage As DataTable, ByVal langID As Integer, ByVal textID As Integer, ByVal defaultText As String) As String
            Dim rows() As DataRow = dtLanguage.Select("LangID = " & langID & " AND TextID = " & textID)
            If rows.Length = 0 OrElse IsDBNull(rows(0)("TextValue")) Then Return defaultText
            Return CStr(rows(0)("TextValue"))
        End Function
    End Class
End Namespace
