' Writes timestamped entries to daily text logs in a Log folder beside the executable, and
' converts material amounts between a small unit and the large units described by rows of a detail
' table. MaterialAmountInLargeUnit breaks an amount into large units across one material's
' consecutive rows. MaterialAmountToSmallAmount multiplies an amount by one matching row's ratio.
' Both functions write 1 into any zero UnitLargeRatio they touch, so they change the caller's
' table.
Imports System.Globalization

Module UtilModule

    Friend Function WriteLogTextFile(ByVal logHeader As String, ByVal logDetail As String, ByVal extFileName As String) As Boolean
        Dim c As CultureInfo = CultureInfo.InvariantCulture
        Dim logPath As String = Application.StartupPath & System.IO.Path.DirectorySeparatorChar & "Log"

        If Not System.IO.Directory.Exists(logPath) Then
            System.IO.Directory.CreateDirectory(logPath)
        End If
        ' The ddMMyyyy suffix starts a new file each calendar day. The invariant culture keeps the
        ' digits stable whatever the machine's locale.
        Dim logDate As String = Now.ToString("ddMMyyyy", c)
        logPath &= System.IO.Path.DirectorySeparatorChar

        Dim filePath As String
        If extFileName <> "" Then
            filePath = logPath & extFileName & "_" & logDate & ".txt"
        Else
            filePath = logPath & "Log_" & logDate & ".txt"
        End If

        Try
            ' Append creates the file if it is missing and otherwise adds to its end. Any failure
            ' inside this Try returns False instead of throwing. Directory creation sits outside
            ' the Try, so it can still throw.
            Dim objFileStream As New System.IO.FileStream(filePath, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.Write)
            Dim objStreamWriter As New System.IO.StreamWriter(objFileStream)
            If Trim(logHeader) <> "" Then
                objStreamWriter.WriteLine(Format(Now, "dd-MM-yyyy HH:mm:ss.fff") & " : " & logHeader)
            End If
            ' The separator is written whenever the detail is non-empty, even if the detail is
            ' only whitespace and was itself skipped.
            If logDetail <> "" Then
                If Trim(logDetail) <> "" Then
                    objStreamWriter.WriteLine(logDetail)
                End If
                objStreamWriter.WriteLine("--------------------------------------------------------------------------------")
            End If
            objStreamWriter.Close()
            objFileStream.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rows from startIndex must list the units of one material together, largest ratio first. The
    ''' loop stops at the first row of another material. The sign is stripped, the magnitude is
    ''' split, and "-" is put back in front.
    ''' </summary>
    Friend Function MaterialAmountInLargeUnit(ByVal dtDetail As DataTable, ByVal startIndex As Integer, ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal unitSmallName As String, ByVal displayNumberFormat As String) As String
        If materialAmount = 0 Then
            Return Format(materialAmount, "#,##0.##") & " " & unitSmallName
        End If
        Dim remainingAmount As Decimal
        If materialAmount < 0 Then
            remainingAmount = materialAmount * (-1)
        Else
            remainingAmount = materialAmount
        End If
        Dim unitRatio As Decimal
        Dim numberOfUnit As Decimal
        Dim amountText As String = ""

        For i As Integer = startIndex To dtDetail.Rows.Count - 1
            If dtDetail.Rows(i)("MaterialID") <> materialID Then Exit For '--------- CEK SETIAP MATERIAL

            ' unitRatio is small units per large unit. For example, with ratios 12 and 1 and
            ' remainingAmount 30, this row shows "2" and 6 carries to the next row. A large ratio
            ' of 0 is written back as 1, as MaterialAmountToSmallAmount does.
            If dtDetail.Rows(i)("UnitLargeRatio") = 0 Then dtDetail.Rows(i)("UnitLargeRatio") = 1
            unitRatio = dtDetail.Rows(i)("UnitSmallRatio") / dtDetail.Rows(i)("UnitLargeRatio")
            If unitRatio = 0 Then
                unitRatio = 1
            End If
            If unitRatio <> 1 Then
                ' Decimal Mod keeps any fractional remainder for the next, smaller row.
                numberOfUnit = Math.Floor(remainingAmount / unitRatio)
                remainingAmount = remainingAmount Mod unitRatio
                If numberOfUnit > 0 Then
                    amountText &= Format(numberOfUnit, "#,##0") & " " & dtDetail.Rows(i)("UnitLargeName") & " "
                End If
            Else
                ' A ratio of 1 takes the whole remainder in displayNumberFormat, so the loop ends
                ' on this row.
                amountText &= Format(remainingAmount, displayNumberFormat) & " " & dtDetail.Rows(i)("UnitLargeName") & " "
                remainingAmount = 0
            End If
            If remainingAmount = 0 Then
                If materialAmount < 0 Then amountText = "-" & amountText
                Return Trim(amountText)
            End If
        Next
        ' Any remainder left after the material's rows is shown in the small unit. With a single
        ' row of ratios 12 and 1 and an amount of 30, the result is "2 <large> 6 <small>".
        If remainingAmount <> 0 Then
            amountText &= Format(remainingAmount, displayNumberFormat) & " " & unitSmallName
        End If
        If materialAmount < 0 Then amountText = "-" & amountText
        Return Trim(amountText)
    End Function

    Friend Function MaterialAmountToSmallAmount(ByVal dtDetail As DataTable, ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal unitLargeID As Integer) As Decimal
        If materialAmount = 0 Then Return 0

        Dim foundDataRow() As DataRow = dtDetail.Select("MaterialID = " & materialID & " AND UnitLargeID = " & unitLargeID)
        ' If no row matches, the amount is returned unchanged, as if it were already in the small
        ' unit. If several rows match, only the first is used.
        If foundDataRow.Length = 0 Then Return materialAmount

        If foundDataRow(0)("UnitLargeRatio") = 0 Then foundDataRow(0)("UnitLargeRatio") = 1
        ' With ratios 12 and 1, an amount of 3 returns 36.
        Return materialAmount * (foundDataRow(0)("UnitSmallRatio") / foundDataRow(0)("UnitLargeRatio"))
    End Function
End Module

Public Enum ViewStockCardType
    Summary = 0
    SummaryMaterialForEachDate = 1
    DetailEachMaterial = 2
    DetailEachMaterialAndReceipt = 3
End Enum
