' Stand-in for the maker's pRoMiSeUtil library (not to be had): the SQL text helpers and the
' document and receipt numbers that the report code calls.
Imports System.Globalization

Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ' Escapes text that the caller puts between single quotes.
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        ' Header, year (four digits with year setting 1, else two), month, then the running number:
        ' "PO2026-12-00015".
        Public Shared Function GetDocumentHeader(ByVal header As Object, ByVal year As Integer, ByVal month As Integer, ByVal number As Integer, ByVal yearSetting As Integer) As String
            Dim yearText As String = If(yearSetting = 1, Format(year, "0000"), Format(year Mod 100, "00"))
            Return HeaderText(header) & yearText & "-" & Format(month, "00") & "-" & Format(number, "00000")
        End Function

        ' Header, two-digit year and month, then the receipt number: "RC2612/000042".
        Public Shared Function GetReceiptHeader(ByVal header As Object, ByVal year As Integer, ByVal month As Integer, ByVal number As Integer) As String
            Return HeaderText(header) & Format(year Mod 100, "00") & Format(month, "00") & "/" & Format(number, "000000")
        End Function

        Public Shared Function SetTemplateCodeToDocumentNumber(ByVal docNumber As String, ByVal templateCode As String) As String
            If templateCode = "" Then Return docNumber
            Return templateCode & "-" & docNumber
        End Function

        Private Shared Function HeaderText(ByVal header As Object) As String
            If IsDBNull(header) OrElse header Is Nothing Then Return ""
            Return CStr(header)
        End Function
    End Class
End Namespace
