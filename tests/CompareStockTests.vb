Imports System.IO

' The pre-calculated sums and the stock card against the weekly counts.
<Collection("db")>
Public Class CompareStockTests
    ''' <summary>
    ''' Every class in the "db" collection shares one database and connection, so each test undoes
    ''' its own inserts and updates in Finally blocks.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Turns each result row into "|"-joined text, with dates as yyyy-MM-dd and everything else
    ''' through ToString, so assertions compare strings such as "2026-11-01|10|120.0000".
    ''' </summary>
    Private Function Rows(ByVal sql As String) As String()
        Return db.DbUtil.List(sql, db.Conn).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), v.ToString())))).ToArray()
    End Function

    ''' <summary>
    ''' Gives the signed small-unit movement of the cup per date and type. The seeded types carry 1
    ''' for opening and receive, -1 for waste and sale, and 0 for the weekly count, so the waste of
    ''' 6 appears as -6.0000.
    ''' </summary>
    Private Function CupSums() As String()
        Return Rows("SELECT DocumentDate, DocumentTypeID, UnitSmallAmount * MovementInStock FROM GH_CompareWeeklyCount_SummaryMaterialPerDocumentType WHERE MaterialID = 101 ORDER BY DocumentDate")
    End Function

    <Fact>
    Public Sub SummaryPerDocumentTypeIsCalculatedAndRecalculatedFromAChangedDocument()
        StockCardModule.GH_CalculateSummaryMaterialPerDocumentType(db.DbUtil, db.Conn, "GHTest")
        Assert.Equal({"2026-11-01|10|120.0000", "2026-11-05|1|24.0000", "2026-11-10|2|-6.0000", "2026-11-12|20|-30.0000", "2026-11-15|30|0.0000"}, CupSums())
        Assert.Contains("1|2026-11-15|2026-11-01|2026-11-15|30|1|2026-11-15", Rows("SELECT * FROM GH_CompareWeeklyCount_WeeklyStockCount"))
        Assert.Contains("30|1|1|2026-11-15|30", Rows("SELECT DocumentID, ShopID, ProductLevelID, DocumentDate, DocumentTypeID FROM GH_CompareWeeklyCount_DocumentForCalculateSummary"))
        Assert.False(IsDBNull(db.DbUtil.List("SELECT LastCalculateStockDateTime FROM GH_CompareWeeklyCount_ConfigSetting", db.Conn).Rows(0)(0)))
        ' The log name contains Date.Now formatted ddMMyyyy, so this finds the file written by the
        ' run above only on the same day.
        Dim logFile As String = Path.Combine(System.Windows.Forms.Application.StartupPath, "Log", "GHTest_" & Date.Now.ToString("ddMMyyyy") & ".txt")
        Assert.Contains("Finish Calculate Summary Material Per DocumentType", File.ReadAllText(logFile))

        ' The waste of the 10th changes and is marked updated; the receipt of the 5th changes
        ' unmarked. Only the changed document's date onwards is calculated again.
        db.Exec("UPDATE DocDetail SET UnitSmallAmount = 8 WHERE DocumentID = 3; UPDATE Document SET UpdateDate = NOW() WHERE DocumentID = 3; " & _
                "UPDATE DocDetail SET UnitSmallAmount = 25 WHERE DocumentID = 2 AND ProductID = 101")
        Try
            StockCardModule.GH_CalculateSummaryMaterialPerDocumentType(db.DbUtil, db.Conn, "GHTest")
            ' Only the 10th moves to -8. The 5th keeps 24 although its detail now says 25, because
            ' document 2's UpdateDate was left untouched and nothing marks it for recalculation.
            Assert.Equal({"2026-11-01|10|120.0000", "2026-11-05|1|24.0000", "2026-11-10|2|-8.0000", "2026-11-12|20|-30.0000", "2026-11-15|30|0.0000"}, CupSums())
        Finally
            db.Exec("UPDATE DocDetail SET UnitSmallAmount = 6 WHERE DocumentID = 3; UPDATE DocDetail SET UnitSmallAmount = 24 WHERE DocumentID = 2 AND ProductID = 101")
            ' Recalculating after the restore puts the summary table back to the seeded sums that
            ' the other tests expect.
            StockCardModule.GH_CalculateSummaryMaterialPerDocumentType(db.DbUtil, db.Conn, "GHTest")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the comparison for shop "1" against count type 30. The stock period and the columns
    ''' come back ByRef, and any non-empty message fails the test here rather than in the caller.
    ''' </summary>
    Private Function CompareReport(ByVal isSummary As Boolean, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal headers As Boolean, _
                            ByRef stockStart As Date, ByRef stockEnd As Date, ByRef columns As List(Of StockCardColumn_Data)) As List(Of CompareStock_Report_Data)
        Dim resultText As String = ""
        Dim result = StockCardModule.GH_CompareStockcardAndStockCount_Summary_Report(db.DbUtil, db.Conn, isSummary, 30, "1", dateFrom, dateTo, _
                     0, 0, 0, 0, headers, "T17", 2, stockStart, stockEnd, columns, resultText)
        Assert.Equal("", resultText)
        Return result
    End Function

    <Fact>
    Public Sub StockCardAgainstWeeklyCountPerMaterialAndPeriod()
        Dim stockStart, stockEnd As Date, columns As List(Of StockCardColumn_Data) = Nothing
        Dim report = CompareReport(True, #11/1/2026#, #11/30/2026#, True, stockStart, stockEnd, columns)
        Assert.Equal({#11/1/2026#, #11/30/2026#}, {stockStart, stockEnd})
        Assert.Equal({"Begin", "RCV", "WST", "Ending"}, columns.Select(Function(c) c.ColumnGroupName).ToArray())
        ' In the summary view, two rows with MaterialID -1 and a default date lead. Each counted
        ' material then appears once per period, ending at the count of the 15th and at the month
        ' end.
        Assert.Equal({"-1@0001-01-01", "-1@0001-01-01", "101@2026-11-15", "101@2026-11-30", "102@2026-11-15", "102@2026-11-30"}, _
                     report.Select(Function(r) r.MaterialData.MaterialID & "@" & r.MaterialData.DocumentDate.ToString("yyyy-MM-dd")).ToArray())

        ' Cups to the count of the 15th, in boxes of 12: 120 + 24 - 6, against 8 boxes counted
        ' where 9 were in stock; the waste group is both the sale and the waste figure.
        Dim cup = report(2).CompareStockPerShopList.Single()
        ' 120 pieces / 12 gives 10, 24 / 12 gives 2, and -6 / 12 gives -0.5. The ending of 11.5 is
        ' 138 pieces in boxes.
        Assert.Equal({"10", "2", "-0.5", "11.5"}, cup.StockCardList.Select(Function(c) c.DisplayAmount).ToArray())
        Dim count = cup.StockCountData
        ' The stock of 9 boxes is 108 pieces: 120 + 24 - 6 - 30, which includes the sale of the
        ' 12th. Counting 8 leaves a difference of -1 box, which is -12 pieces.
        Assert.Equal({"9", "8", "-1", "-200 %", "1,600 %", "-100 %", "counted late"}, _
                     {count.Display_StockAmount, count.Display_CountAmount, count.Display_DiffAmount, count.Display_CompareWithSaleAmountPercent, _
                      count.Display_CompareWithStockAndSalePercent, count.Display_CompareWithWasteAndSalePercent, count.StockCountNote})
        ' The second half of the month opens after the sale and has no count.
        Dim later = report(3).CompareStockPerShopList.Single()
        ' The next period opens at the 9 boxes left on the 15th. No count follows, so the count
        ' shows "N/A".
        Assert.Equal("9", later.StockCardList(0).DisplayAmount)
        Assert.Equal("N/A", later.StockCountData.Display_CountAmount)

        ' Without the summary flag, neither the leading -1 rows nor the month-end period rows
        ' appear, only the rows ending at a count.
        report = CompareReport(False, #11/1/2026#, #11/30/2026#, False, stockStart, stockEnd, columns)
        Assert.Equal({"101@2026-11-15", "102@2026-11-15"}, report.Select(Function(r) r.MaterialData.MaterialID & "@" & r.MaterialData.DocumentDate.ToString("yyyy-MM-dd")).ToArray())

        ' Flour shown in kg and counted too, after a waste of 1 g: in kg the waste rounds to 0, so
        ' the percent stays the one of the small amounts.
        db.Insert("MaterialDocumentTypeUnitSetting", 1, 7, 201, 2, 3, 1)
        db.Insert("DocDetail", 30, 1, 201, 5000, 5, 5.499, 3)
        db.AddDocument(43, 1, 2, #11/10/2026#, 201, 1)
        Try
            report = CompareReport(False, #11/1/2026#, #11/30/2026#, False, stockStart, stockEnd, columns)
            Dim flour = report.Single(Function(r) r.MaterialData.MaterialID = 201).CompareStockPerShopList.Single().StockCountData
            ' Flour's stock to the 15th is 5000 + 2000 - 1500 - 1 = 5499 g, shown as 5.5 kg, and 5
            ' kg counted gives -0.5. The percent uses grams: -499 g against the 1 g waste gives
            ' -49,900 %.
            Assert.Equal({"5.5", "-0.5", "-49,900 %"}, {flour.Display_StockAmount, flour.Display_DiffAmount, flour.Display_CompareWithSaleAmountPercent})
        Finally
            db.Exec("DELETE FROM DocDetail WHERE DocumentID IN (30, 43) AND ProductID = 201; DELETE FROM Document WHERE DocumentID = 43; " & _
                    "DELETE FROM MaterialDocumentTypeUnitSetting WHERE MaterialID = 201")
        End Try

        ' No weekly count falls between the 2nd and the 14th, so the list is empty. The returned
        ' stock period is still the range that was asked for.
        Assert.Empty(CompareReport(True, #11/2/2026#, #11/14/2026#, False, stockStart, stockEnd, columns))
        Assert.Equal({#11/2/2026#, #11/14/2026#}, {stockStart, stockEnd})
    End Sub
End Class
