' Minimum stock, amounts in units, and products using a material.
<Collection("db")>
Public Class UnitAndMinimumStockTests
    ''' <summary>
    ''' Shared through the "db" collection, so every insert below is deleted again in a Finally
    ''' block.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
    End Sub

    ' On 30 November the cup (minimum 120) holds 108 and the lid (minimum 20) holds 20.
    <Fact>
    Public Sub MinimumStockTableListsMaterialsUnderTheirMinimum()
        ' Only the cup is listed, because 108 < 120; the lid at 20 equals its minimum of 20.
        ' Amounts are shown in boxes: 120/12 = 10 and 108/12 = 9.
        Dim data As DataTable = StockCardModule.MinimumStockViewDetail(db.DbUtil, db.Conn, 1, #11/30/2026#, 0, 0, 0, 0, 6)
        Assert.Equal(1, data.Rows.Count)
        Assert.Equal({"101", "Box", "10", "9"}, {data.Rows(0)("MaterialID"), data.Rows(0)("UnitName"), data.Rows(0)("MinimumAmount"), data.Rows(0)("CurrentAmount")})

        ' A minimum-stock group linked to the shop replaces the materials' own minimum.
        db.Insert("MaterialMinimumStockGroup", 1, 0)
        ' Linking group 1 to inventory 1 makes the group's table the source of minimums for this
        ' shop.
        db.Insert("MaterialMinimumStockGroupLinkInventory", 1, 1)
        ' The 2 and 12 in this row give the asserted minimum of 24 for the lid, which holds 20 and
        ' is now listed; the cup has no row here and drops out.
        db.Insert("MaterialMinimumStockTable", 1, 102, 2, 12)
        Try
            data = StockCardModule.MinimumStockViewDetail(db.DbUtil, db.Conn, 1, #11/30/2026#, 0, 0, 0, 0, 6)
            Assert.Equal({"102|24|20"}, data.Rows.Cast(Of DataRow)().Select(Function(r) r("MaterialID") & "|" & r("MinimumAmount") & "|" & r("CurrentAmount")).ToArray())
        Finally
            ' Deletion runs from the table rows, through the link, to the group.
            db.Exec("DELETE FROM MaterialMinimumStockTable; DELETE FROM MaterialMinimumStockGroupLinkInventory; DELETE FROM MaterialMinimumStockGroup")
        End Try
    End Sub

    <Fact>
    Public Sub MinimumStockListIncludesTheEqualOnlyWhenAsked()
        Dim list As List(Of MaterialForDisplayMinimumStock_Data) = Nothing, resultText As String = ""
        ' The False flag leaves out materials exactly at their minimum, so only the cup is
        ' returned, with its small amounts (120, 108) and display amounts in boxes (10, 9).
        Assert.True(StockCardModule.ReturnListOfMinimumStockDetail(db.DbUtil, db.Conn, 1, #11/30/2026#, False, 0, 0, 0, 0, False, 7, list, resultText), resultText)
        Assert.Equal({101}, list.Select(Function(m) m.MaterialID).ToArray())
        Assert.Equal({120D, 108D, 10D, 9D}, {list(0).MimimumStock_SmallAmount, list(0).CurrentStock_SmallAmount, list(0).MimimumStock_DisplayAmount, list(0).CurrentStock_DisplayAmount})

        ' With True, the lid at 20 against a minimum of 20 is included as well.
        Assert.True(StockCardModule.ReturnListOfMinimumStockDetail(db.DbUtil, db.Conn, 1, #11/30/2026#, False, 0, 0, 0, 0, True, 7, list, resultText), resultText)
        Assert.Contains(102, list.Select(Function(m) m.MaterialID))
    End Sub

    <Fact>
    Public Sub AmountAsUnitText()
        ' 30 pieces with a 12-piece box give 2 Box 6 Piece; for -30 the sign appears only on the
        ' first part.
        Assert.Equal("2 Box 6 Piece", StockCardModule.MaterialAmountInProperUnit(db.DbUtil, db.Conn, 102, 30))
        Assert.Equal("-2 Box 6 Piece", StockCardModule.MaterialAmountInProperUnit(db.DbUtil, db.Conn, 102, -30))
        Assert.Equal("7 Bag", StockCardModule.MaterialAmountInProperUnit(db.DbUtil, db.Conn, 103, 7))
    End Sub

    <Fact>
    Public Sub CountCellInTheCountUnit()
        ' Built in memory with no database, so only the ratio columns drive the conversion.
        Dim sheet As New DataTable
        sheet.Columns.Add("Summary")
        sheet.Columns.Add("UnitSmallRatio", GetType(Double))
        sheet.Columns.Add("UnitLargeRatio", GetType(Double))
        ' Summary is held as text "30"; with a ratio of 12 it becomes 2.5, a ratio of 0 leaves 30
        ' as it is, and a DBNull cell yields 0.
        sheet.Rows.Add("30", 12, 1)
        sheet.Rows.Add("30", 0, 1)
        sheet.Rows.Add(DBNull.Value, 12, 1)
        Assert.Equal(2.5D, StockCardModule.ConvertMaterialAmountInStockCountToStockCountUnit(sheet, 0, "Summary"))
        Assert.Equal(30D, StockCardModule.ConvertMaterialAmountInStockCountDataRowToStockCountUnit(sheet.Rows(1), "Summary"))
        Assert.Equal(0D, StockCardModule.ConvertMaterialAmountInStockCountDataRowToStockCountUnit(sheet.Rows(2), "Summary"))
    End Sub

    <Fact>
    Public Sub AmountSplitOverTheUnitRows()
        ' With False, the whole 30 goes into the first unit row as 2.5 Box and 0 Piece; with True,
        ' -30 is split into -2 Box and -6 Piece, each carrying the sign.
        Dim rows As DataTable = StockCardModule.StockCountAmountInProperUnit(db.DbUtil, db.Conn, 101, 30, 1, False)
        Assert.Equal({"Box:2.5", "Piece:0"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) r("UnitLargeName") & ":" & CDec(r("AmountInUnit"))).ToArray())
        rows = StockCardModule.StockCountAmountInProperUnit(db.DbUtil, db.Conn, 101, -30, 1, True)
        Assert.Equal({"Box:-2", "Piece:-6"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) r("UnitLargeName") & ":" & CDec(r("AmountInUnit"))).ToArray())
    End Sub

    <Fact>
    Public Sub ProductsThatUseAMaterial()
        Dim list As List(Of ProductComponentDetail_Data) = Nothing, resultText As String = ""
        ' Material code M101 is used by one product, P1001 Coffee, at 1 Piece.
        Assert.True(StockCardModule.ListProductDataUseSelectedMaterial(db.DbUtil, db.Conn, "1", "M101", #11/1/2026#, #11/30/2026#, "T15", 2, list, resultText), resultText)
        Assert.Equal({"P1001|Coffee|1|Piece"}, list.Select(Function(p) p.ProductCode & "|" & p.ProductName & "|" & p.MaterialAmount.ToString("0.##") & "|" & p.UnitName).ToArray())

        ' An unknown code still returns True, with an empty list rather than a failure.
        Assert.True(StockCardModule.ListProductDataUseSelectedMaterial(db.DbUtil, db.Conn, "1", "NONE", #11/1/2026#, #11/30/2026#, "T15", 2, list, resultText))
        Assert.Empty(list)
    End Sub
End Class
