' The stock-count layout, the count sheets and the comparison with a count document.
<Collection("db")>
Public Class StockCountTests
    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
    End Sub

    Private Shared Function Sheet(ByVal data As DataTable) As String()
        Return data.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r("MaterialID"), r("Begining"), r("StockColumn1"), r("StockColumn2"), r("StockColumn3"), r("Summary"))).ToArray()
    End Function

    <Fact>
    Public Sub CountLayoutHasOpeningMovementsSalesAndSummary()
        Dim layout As DataTable = StockCardModule.StockCountColumn(db.DbUtil, db.Conn)
        Assert.Equal({"Begining", "StockColumn1", "StockColumn2", "StockColumn3", "Summary"}, layout.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ColumnName"))).ToArray())
        Assert.Equal({3, 1, 1, 2, 5}, layout.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ColumnType"))).ToArray())
    End Sub

    <Fact>
    Public Sub EachCountSheetListsItsOwnMaterials()
        Dim layout As DataTable = StockCardModule.StockCountColumn(db.DbUtil, db.Conn)
        Assert.Equal({"101|120|24|-6|-30|108", "102|30|0|0|-10|20"}, _
                     Sheet(StockCardModule.MonthlyStockCountViewDetail(db.DbUtil, db.Conn, layout, 1, #11/1/2026#, #11/30/2026#, 0, 0, 0, 0, "T11")))
        ' The count document brings its flour line onto the monthly sheet.
        Assert.Equal({"101|120|24|-6|-30|108", "102|30|0|0|-10|20", "201|5000|2000|0|-1500|5500"}, _
                     Sheet(StockCardModule.MonthlyStockCountViewDetail(db.DbUtil, db.Conn, layout, 1, #11/1/2026#, #11/30/2026#, 50, 1, 0, 0, 0, 0, "T11")))
        ' A daily count on the 12th opens with everything before that day.
        Assert.Equal({"101|138|0|0|-30|108"}, Sheet(StockCardModule.DailyStockCountViewDetail(db.DbUtil, db.Conn, layout, 1, #11/12/2026#, 0, 0, 0, 0, "T11")))
        Assert.Equal({"102|30|0|0|-10|20"}, Sheet(StockCardModule.WeeklyStockCountViewDetail(db.DbUtil, db.Conn, layout, 1, #11/1/2026#, #11/30/2026#, 0, 0, 0, 0, "T11")))
        Assert.Equal({"201|5000|2000|0|-1500|5500"}, Sheet(StockCardModule.OtherStockCountViewDetail(db.DbUtil, db.Conn, layout, 1, #11/1/2026#, #11/30/2026#, 5, 0, 0, 0, 0, "T11")))
    End Sub

    <Fact>
    Public Sub StockThatDiffersFromTheCountDocumentIsMarkedForWriting()
        Dim data As DataTable = StockCardModule.CompareCurrentStockInDBAndStockCountForMonthlyStockDocument(db.DbUtil, db.Conn, 50, 1, 1, #11/1/2026#, #11/30/2026#, "T13")
        Dim rows = data.Rows.Cast(Of DataRow)().OrderBy(Function(r) CInt(r("MaterialID"))).Select(Function(r) String.Join("|", r("MaterialID"), r("UpdateInDB"), CDec(r("CurrentStockInDocument")).ToString("0.##"), r("UnitID"))).ToArray()
        ' The cup agrees; the lids are written in pieces, the flour in grams, and the straw, which
        ' has no unit row, in its small amount.
        Assert.Equal({"101|0|9|1", "102|1|20|2", "103|1|7|0", "201|1|5500|4"}, rows)

        ' A second computer's copy of the receive type does not count the receipt twice.
        db.Insert("DocumentType", 1, 1, 2, 1, "RV", "Receive", 1, 0)
        Try
            data = StockCardModule.CompareCurrentStockInDBAndStockCountForMonthlyStockDocument(db.DbUtil, db.Conn, 50, 1, 1, #11/1/2026#, #11/30/2026#, "T13")
            Assert.Equal(0, data.Select("MaterialID = 101")(0)("UpdateInDB"))
        Finally
            db.Exec("DELETE FROM DocumentType WHERE ComputerID = 1")
        End Try
    End Sub
End Class
