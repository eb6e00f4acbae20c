' The per-day card, missing units, the in/out ledger and one material's card.
<Collection("db")>
Public Class StockCardDetailTests
    ''' <summary>
    ''' Shared with the other "db" classes. The tests here add rows and remove them in Finally
    ''' blocks so that the seeded figures stay intact.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Joins the named columns in the order given. ToString turns DBNull into "", which is why
    ''' empty cells show as "||".
    ''' </summary>
    Private Shared Function Cells(ByVal row As DataRow, ByVal ParamArray names() As String) As String
        Dim values As New List(Of String)
        For Each name In names
            values.Add(row(name).ToString())
        Next
        Return String.Join("|", values)
    End Function

    Private Shared Function Lines(ByVal rows As IEnumerable(Of DataRow), ByVal ParamArray names() As String) As String()
        Dim result As New List(Of String)
        For Each row In rows
            result.Add(Cells(row, names))
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Builds the in/out card for shop 1 from 1 to 30 November 2026 and fails with the library's
    ''' message on False. If no summary line follows the material, FindIndex gives -1, Take(0)
    ''' applies, and the result is empty.
    ''' </summary>
    Private Function Ledger(ByVal viewType As ViewStockCardType, ByVal materialID As String) As DataRow()
        Dim data As DataTable = Nothing, resultText As String = ""
        Assert.True(StockCardModule.CreateStockCardInOutForBackOffice(db.DbUtil, db.Conn, viewType, False, 1, 1, 11, 2026, 30, 11, 2026, _
                    -1, -1, "", 0, 0, 0, 0, 2, "T5", data, resultText), resultText)
        ' The material's lines, from its name line to its summary line.
        Dim rows = data.Rows.Cast(Of DataRow)().SkipWhile(Function(r) r("MaterialID").ToString() <> materialID).ToList()
        Return rows.Take(rows.FindIndex(Function(r) r("LineType") = StockCardModule.LINETYPE_SUMMARYAMOUNT) + 1).ToArray()
    End Function

    <Fact>
    Public Sub PerDayCardHasADayLineAndATotalLinePerMaterial()
        Dim layout As DataTable = StockCardModule.StockCardViewColumn(db.DbUtil, db.Conn)
        Dim shops As String = "", resultText As String = ""
        Dim data As DataTable = StockCardModule.StockcardViewDetailDisplayEachDayPerMaterial(db.DbUtil, db.Conn, layout, "1,2", _
                                #11/1/2026#, #11/30/2026#, -1, -1, "", 0, 0, 0, 0, "T3", 2, shops, resultText)
        Assert.Equal("", resultText)
        ' Shop names come back joined, and not in the order of the IDs "1,2".
        Assert.Equal("Branch Shop, Main Shop", shops)
        Dim cups() As DataRow = data.Select("MaterialID = '101'")
        ' The 30 days of November give 30 day lines, plus one total line.
        Assert.Equal(31, cups.Length)
        ' cups(4) is 5 November: it opens at 10 boxes (120/12), receives 2 (24/12) and ends at 12.
        Assert.Equal("10|2|0|12|0|12", Cells(cups(4), "Begin", "StockColumn1", "StockColumn2", "Ending", "StockColumn3", "Summary"))
        ' cups(11) is 12 November: it opens at 11.5 after the waste, and the sale of 30 pieces is
        ' -2.5 boxes in StockColumn3, leaving 9.
        Assert.Equal("11.5|0|0|11.5|-2.5|9", Cells(cups(11), "Begin", "StockColumn1", "StockColumn2", "Ending", "StockColumn3", "Summary"))
        ' The total line: the sums of the month, with the ending and summary of its last day.
        Assert.Equal("99|10|2|-0.5|9|-2.5|9|-3", Cells(cups(30), "DocumentYear", "Begin", "StockColumn1", "StockColumn2", "Ending", "StockColumn3", "Summary", "ActualUse"))

        ' An adjustment of a type in no group adds 500 g of flour on the 13th: it enters that day's
        ' balance, so a view from the 14th opens as the 14th of the whole month does.
        db.Insert("DocumentType", 41, 1, 1, 0, "AJ", "Adjust", 1, 0)
        db.Insert("DocumentType", 41, 1, 2, 0, "AJ", "Adjust", 1, 0)
        ' Type 41 has no DocumentTypeGroupValue row, so its 500 g appears under "Not In Mapping"
        ' rather than a group column.
        db.AddDocument(41, 1, 41, #11/13/2026#, 201, 500)
        Try
            layout = StockCardModule.StockCardViewColumn(db.DbUtil, db.Conn)
            Dim flour() As DataRow = StockCardModule.StockcardViewDetailDisplayEachDayPerMaterial(db.DbUtil, db.Conn, layout, "1,2", _
                                     #11/1/2026#, #11/30/2026#, -1, -1, "", 0, 0, 0, 0, "T3", 2, shops, resultText).Select("MaterialID = '201'")
            Assert.Equal("5,500|500|6,000|6,000|500|6 Kg", Cells(flour(12), "Begin", "Not In Mapping", "Ending", "Summary", "ActualUse", "AmountInLargeUnit"))
            Assert.Equal("6,000", flour(13)("Begin"))
            Assert.Equal("500|6,000|6,000", Cells(flour(30), "Not In Mapping", "Ending", "Summary"))
            ' Starting the view on the 14th must still count the adjustment of the 13th into the
            ' opening balance, giving 6,000.
            flour = StockCardModule.StockcardViewDetailDisplayEachDayPerMaterial(db.DbUtil, db.Conn, layout, "1,2", _
                    #11/14/2026#, #11/30/2026#, -1, -1, "", 0, 0, 0, 0, "T3", 2, shops, resultText).Select("MaterialID = '201'")
            Assert.Equal("6,000", flour(0)("Begin"))
        Finally
            db.Exec("DELETE FROM DocumentType WHERE DocumentTypeID = 41; DELETE FROM Document WHERE DocumentID = 41; DELETE FROM DocDetail WHERE DocumentID = 41")
        End Try
    End Sub

    <Fact>
    Public Sub MaterialsWithBrokenUnitsAreListedWithTheirReason()
        ' Materials 103, 104 and 105 are listed with three different reasons: a small unit without
        ' ratios, a ratio to the missing large unit 9, and the missing small unit 99.
        Dim data As DataTable = StockCardModule.ListMissingUnitMaterialDetail(db.DbUtil, db.Conn, 0, 0, 0, 0, 4)
        Assert.Equal({"103", "104", "105"}, Lines(data.Select(), "MaterialID"))
        Assert.Equal(3, Lines(data.Select(), "MissingReason").Distinct().Count())
    End Sub

    <Fact>
    Public Sub LedgerShowsEachDocumentWithItsBalance()
        Dim cup() As DataRow = Ledger(ViewStockCardType.DetailEachMaterial, "101")
        ' The material line (type 6) comes first, then the brought-forward line with its default
        ' caption and 10 boxes. One line per document follows, numbered as header, year, month and
        ' running number. The summary line (type 3) totals in 2 and out 0.5 + 2.5 = 3.
        Assert.Equal({"||||Box|6", "|ยอดยกมา||10|Box|1", "RV2026-11-00002|2||12|Box|2", "WS2026-11-00003||0.5|11.5|Box|2", _
                      "SL2026-11-00004||2.5|9|Box|2", "|2|3|||3"}, _
                     Lines(cup.Take(6), "DocumentNumber", "InAmount", "OutAmount", "BalanceAmount", "UnitName", "LineType"))
        Assert.Equal("ยอดยกมา", cup(1)("InAmount"))
        ' The flour sorts after the straw, which has no unit ratio and is left out.
        Assert.Equal({"RV2026-11-00002|2,000||7,000", "SL2026-11-00004||1,500|5,500"}, _
                     Lines(Ledger(ViewStockCardType.DetailEachMaterial, "201").Skip(2).Take(2), "DocumentNumber", "InAmount", "OutAmount", "BalanceAmount"))

        ' With a caption row and a program property row added, the brought-forward caption is read
        ' from the caption table and receipt 2's number gains its template code "HQ".
        db.Insert("InventoryLanguageText", 2, 1, 2, 1, "Brought forward")
        db.Insert("ProgramPropertyValue", 25, 0, 1)
        Try
            cup = Ledger(ViewStockCardType.DetailEachMaterial, "101")
            Assert.Equal("Brought forward", cup(1)("InAmount"))
            Assert.Equal("HQ-RV2026-11-00002", cup(2)("DocumentNumber"))
        Finally
            ' The seed puts no rows in either table, so emptying them restores the starting state.
            db.Exec("DELETE FROM InventoryLanguageText")
            db.Exec("DELETE FROM ProgramPropertyValue")
        End Try
    End Sub

    <Fact>
    Public Sub LedgerWithReceiptsPutsVoidsBack()
        Dim lid() As DataRow = Ledger(ViewStockCardType.DetailEachMaterialAndReceipt, "102")
        ' The lid opens at 30. Receipt 15 takes 3, giving 27, and receipt 16 takes 2, giving 25.
        ' The void of 16 puts 2 back, giving 27, and the summary shows in 2, out 5. Replace blanks
        ' the brought-forward caption.
        Assert.Equal({"|||30|", "RC2611/000015||3|27|Receipt", "RC2611/000016||2|25|Receipt", "RC2611/000016|2||27|Void Receipt", "|2|5||"}, _
                     Lines(lid.Skip(1).Take(5), "DocumentNumber", "InAmount", "OutAmount", "BalanceAmount", "DocumentTypeName").Select(Function(l) l.Replace("ยอดยกมา", "")).ToArray())

        Dim data As DataTable = Nothing, resultText As String = ""
        ' 30 February 2026 does not exist, so the call returns False with a message instead of
        ' throwing.
        Assert.False(StockCardModule.CreateStockCardInOutForBackOffice(db.DbUtil, db.Conn, ViewStockCardType.DetailEachMaterial, False, 1, 30, 2, 2026, 30, 11, 2026, _
                     -1, -1, "", 0, 0, 0, 0, 2, "T5", data, resultText))
        Assert.NotEqual("", resultText)
    End Sub

    <Fact>
    Public Sub OneMaterialCardKeepsARunningBalance()
        Dim data As DataTable = Nothing, resultText As String = ""
        Assert.True(StockCardModule.CreateStockCardEachMaterailForBackOffice(db.DbUtil, db.Conn, "1", 1, 11, 2026, 30, 11, 2026, 101, 2, "T8", data, resultText), resultText)
        ' Movements are in pieces, and CurrentAmount runs 120, 144, 138, 108, shown as boxes of
        ' 12. The sale line carries no document number.
        Assert.Equal({"Initial|120|120|10", "RV2026-11-00002|24|144|12", "WS2026-11-00003|-6|138|11.5", "|-30|108|9"}, _
                     Lines(data.Select(), "DocumentNumber", "MovementAmount", "CurrentAmount", "Display_CurrentAmount"))

        ' With the receipt flag, the sale shows as one line per receipt, one cup per coffee: 3 and
        ' 2. The voided receipt 16 still takes its 2 here.
        data = StockCardModule.StockcardViewDetailEachMaterial(db.DbUtil, db.Conn, "1", #11/1/2026#, #11/30/2026#, 101, True, 2, 1, 2, "T8")
        Assert.Equal({"RC2611/000015|-3|135|1", "RC2611/000016|-2|133|1"}, _
                     Lines(data.Select("DocumentTypeID = 20"), "DocumentNumber", "MovementAmount", "CurrentAmount", "IsReceipt"))

        ' The coffee's recipe of 2025 took two cups: it ended before these sales and counts nothing.
        db.Insert("PComponentGroup", 2, 1001, 1, #1/1/2025#, #12/31/2025#, 0)
        db.Insert("ProductComponent", 2, 1001, 1, 101, 2)
        Try
            data = StockCardModule.StockcardViewDetailEachMaterial(db.DbUtil, db.Conn, "1", #11/1/2026#, #11/30/2026#, 101, True, 2, 1, 2, "T8")
            Assert.Equal({"RC2611/000015|-3", "RC2611/000016|-2"}, Lines(data.Select("DocumentTypeID = 20"), "DocumentNumber", "MovementAmount"))
        Finally
            db.Exec("DELETE FROM PComponentGroup WHERE PGroupID = 2; DELETE FROM ProductComponent WHERE PGroupID = 2")
        End Try

        ' The branch shop sells 4 coffees on the same day, on receipt 17: each sale document lists
        ' its own shop's receipts.
        db.AddDocument(42, 2, 20, #11/12/2026#, 101, 4, 102, 4)
        db.Insert("OrderTransaction", 3, 1, 2, 8, 2026, 11, 17, #11/12/2026#, 2, 0, 2, #11/12/2026 1:00:00 PM#, DBNull.Value)
        db.Insert("OrderDetail", 3, 1, 1001, 4, 1, 0, 1)
        Try
            data = StockCardModule.StockcardViewDetailEachMaterial(db.DbUtil, db.Conn, "1,2", #11/1/2026#, #11/30/2026#, 101, True, 2, 1, 2, "T8")
            Assert.Equal({"RC2611/000015|-3|135", "RC2611/000016|-2|133", "RC2611/000017|-4|129"}, _
                         Lines(data.Select("DocumentTypeID = 20"), "DocumentNumber", "MovementAmount", "CurrentAmount"))
        Finally
            db.Exec("DELETE FROM Document WHERE DocumentID = 42; DELETE FROM DocDetail WHERE DocumentID = 42; " & _
                    "DELETE FROM OrderTransaction WHERE TransactionID = 3; DELETE FROM OrderDetail WHERE TransactionID = 3")
        End Try
    End Sub

    <Fact>
    Public Sub AmountsInLargeUnitsSplitOverTheUnits()
        Dim layout As DataTable = Nothing, data As DataTable = Nothing, resultText As String = ""
        Assert.True(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 1, 12, 2026, 31, 12, 2026, _
                    -1, -1, "", 0, 0, 0, 0, "TU", 2, layout, data, resultText), resultText)
        ' 40 lids wasted with no opening: boxes of 12 and the rest in pieces, signed.
        Assert.Equal("-3 Box 4 Piece", data.Select("MaterialID = '102'")(0)("AmountInLargeUnit"))
        Assert.Equal("0 Piece", data.Select("MaterialID = '101'")(0)("AmountInLargeUnit"))
    End Sub
End Class
