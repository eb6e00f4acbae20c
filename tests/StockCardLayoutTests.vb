' The stock-card column layout and the summary stock card.
<Collection("db")>
Public Class StockCardLayoutTests
    ''' <summary>
    ''' Every test in the "db" collection shares this one fixture, so each test undoes its inserts
    ''' in a Finally block and the next test sees the same seeded data.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Joins one field of every row with "|" in row order, so a single assert checks both the
    ''' values and their order; CStr throws on a DBNull cell, so only fields filled on every row can
    ''' be read this way.
    ''' </summary>
    Private Function Columns(ByVal table As DataTable, ByVal field As String) As String
        Dim names As New List(Of String)
        For Each row As DataRow In table.Rows
            names.Add(CStr(row(field)))
        Next
        Return String.Join("|", names)
    End Function

    <Fact>
    Public Sub ColumnLayoutFollowsGroupsAndConfiguredCaptions()
        ' In the seeded layout, the receive and waste columns (type 1) sit between Begin (3) and
        ' Ending (4), and the sale column (type 2) follows Ending, before Summary (5) and
        ' ActualUse (6).
        Dim layout As DataTable = StockCardModule.StockCardViewColumn(db.DbUtil, db.Conn)
        Assert.Equal("Begin|StockColumn1|StockColumn2|Ending|StockColumn3|Summary|ActualUse", Columns(layout, "ColumnName"))
        Assert.Equal("Begin|RCV|WST|Ending|SAL|Summary|Actual Use", Columns(layout, "GroupHeader"))
        Assert.Equal("3|1|1|4|2|5|6", Columns(layout, "ColumnType"))

        ' A single caption row renames Begin, Ending, Summary and ActualUse, giving
        ' "Opening|RCV|WST|Left|All|SAL|Used", while the group headers RCV, WST and SAL keep their
        ' own names.
        db.Insert("DocumentTypeGroupStockEndingColumn", "Opening", "Left", "All", "Used", 1)
        Try
            layout = StockCardModule.StockCardViewColumn(db.DbUtil, db.Conn)
            Assert.Equal("Opening|RCV|WST|Left|All|SAL|Used", Columns(layout, "GroupHeader"))
        Finally
            ' Removing the captions in Finally keeps a failed assert from leaking renamed headers
            ' into later layouts.
            db.Exec("DELETE FROM DocumentTypeGroupStockEndingColumn")
        End Try

        ' Display form 1: the shop-transfer group gets a receive-from-shop column, and there is no
        ' actual-use column. An approved document of an unmapped type adds Not In Mapping.
        db.Insert("ProgramPropertyValue", 13, 0, 1)
        db.Insert("DocumentTypeGroupValue", 25, 1)
        db.Insert("DocumentType", 40, 1, 1, 0, "RT", "Return", -1, 0)
        db.Insert("Document", 40, 1, 40, 2, #11/20/2026#, 2026, 11, 40, 1, 0, 0, 0, 0, 0, DBNull.Value, DBNull.Value, DBNull.Value)
        Try
            layout = StockCardModule.StockCardViewColumn(db.DbUtil, db.Conn)
            ' StockColumn-1 lands right after StockColumn1, ActualUse disappears, and Not In
            ' Mapping is appended last because of document 40.
            Assert.Equal("Begin|StockColumn1|StockColumn-1|StockColumn2|Ending|StockColumn3|Summary|Not In Mapping", Columns(layout, "ColumnName"))
        Finally
            ' A single Exec runs several semicolon-separated statements, undoing all four inserts
            ' above.
            db.Exec("DELETE FROM ProgramPropertyValue; DELETE FROM DocumentTypeGroupValue WHERE DocumentTypeID = 25; " & _
                    "DELETE FROM DocumentType WHERE DocumentTypeID = 40; DELETE FROM Document WHERE DocumentID = 40")
        End Try
    End Sub

    <Fact>
    Public Sub SummaryCardAddsUpTheDocuments()
        ' The call below fills these three variables, and later calls refill them, so this test
        ' reuses them throughout.
        Dim layout As DataTable = Nothing, data As DataTable = Nothing, resultText As String = ""
        ' The period is passed as day, month, year triples (1/11/2026 to 30/11/2026); on failure
        ' Assert.True shows resultText.
        Assert.True(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 1, 11, 2026, 30, 11, 2026, _
                    -1, -1, "", 0, 0, 0, 0, "T2", 2, layout, data, resultText), resultText)
        ' Worked trace for the cup in boxes of 12: Begin 120/12 = 10, then 10 + 2 - 0.5 = 11.5
        ' Ending, then 11.5 - 2.5 = 9 Summary. ActualUse is waste plus sale, -0.5 + -2.5 = -3.
        Dim cup As DataRow = data.Select("MaterialID = '101'")(0)
        ' In boxes of 12: opening 120, +24 received, -6 wasted, -30 sold.
        Assert.Equal({"10", "2", "-0.5", "11.5", "-2.5", "9", "-3"}, _
                     {cup("Begin"), cup("StockColumn1"), cup("StockColumn2"), cup("Ending"), cup("StockColumn3"), cup("Summary"), cup("ActualUse")})
        Assert.Equal("Box", cup("UnitName"))
        Assert.Equal("9 Box", cup("AmountInLargeUnit"))
        Dim flour As DataRow = data.Select("MaterialID = '201'")(0)
        ' Flour stays in grams with thousands separators, and the 5,500 g summary reads as "5 Kg
        ' 500 Gram".
        Assert.Equal({"5,000", "5,500", "5 Kg 500 Gram"}, {flour("Begin"), flour("Summary"), flour("AmountInLargeUnit")})
        ' Group and dept header rows come before their materials.
        Assert.Equal("-1|-1|101|102|-1|-1|201", Columns(data, "MaterialID"))

        ' An adjustment of a type in no group adds 500 g of flour on the 13th. It is counted once.
        db.Insert("DocumentType", 41, 1, 1, 0, "AJ", "Adjust", 1, 0)
        ' The same type ID is inserted twice with a different third value, yet the 500 g
        ' adjustment appears once: Ending 7,500, Summary 6,000, Not In Mapping 500.
        db.Insert("DocumentType", 41, 1, 2, 0, "AJ", "Adjust", 1, 0)
        db.AddDocument(41, 1, 41, #11/13/2026#, 201, 500)
        Try
            Assert.True(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 1, 11, 2026, 30, 11, 2026, _
                        -1, -1, "", 0, 0, 0, 0, "T2", 2, layout, data, resultText), resultText)
            flour = data.Select("MaterialID = '201'")(0)
            Assert.Equal({"7,500", "6,000", "500", "6 Kg"}, {flour("Ending"), flour("Summary"), flour("Not In Mapping"), flour("AmountInLargeUnit")})
        Finally
            db.Exec("DELETE FROM DocumentType WHERE DocumentTypeID = 41; DELETE FROM Document WHERE DocumentID = 41; DELETE FROM DocDetail WHERE DocumentID = 41")
        End Try

        ' A pack of cups whose large ratio is not filled in (0) is taken as 1 large unit.
        db.Insert("UnitLarge", 5, "Pack")
        ' The cup still reads "9 Box", so the pack row with a zero large ratio does not take over
        ' the large-unit text.
        db.Insert("UnitRatio", 1, 5, 6, 0, 0)
        Try
            Assert.True(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 1, 11, 2026, 30, 11, 2026, _
                        -1, -1, "", 0, 0, 0, 0, "T2", 2, layout, data, resultText), resultText)
            Assert.Equal("9 Box", data.Select("MaterialID = '101'")(0)("AmountInLargeUnit"))
        Finally
            db.Exec("DELETE FROM UnitRatio WHERE UnitLargeID = 5; DELETE FROM UnitLarge WHERE UnitLargeID = 5")
        End Try

        ' A second sale group, with no documents: each sale group keeps its own column.
        db.Insert("DocumentTypeGroup", 4, "RTN", "Return", -1, 1)
        Try
            Assert.True(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 1, 11, 2026, 30, 11, 2026, _
                        -1, -1, "", 0, 0, 0, 0, "T2", 2, layout, data, resultText), resultText)
            cup = data.Select("MaterialID = '101'")(0)
            ' The empty group adds StockColumn4 at 0, while the cup's sale column (-2.5) and
            ' Summary (9) are unchanged.
            Assert.Equal({"-2.5", "0", "9"}, {cup("StockColumn3"), cup("StockColumn4"), cup("Summary")})
        Finally
            db.Exec("DELETE FROM DocumentTypeGroup WHERE DocumentTypeGroupID = 4")
        End Try

        ' Grouped by the report's material grouping, listing the monthly-count materials: the cups
        ' dept stands as sub-group 5 of grouping 1.
        db.Insert("Report_Material_Grouping", 1, 5, "D11", "Cups and lids", 1)
        Try
            ' StockcardViewDetail takes Date values instead of triples and reuses the layout from
            ' the last call. With the grouping, only the cups dept is listed: two header rows,
            ' then 101 and 102, and the flour is left out.
            data = StockCardModule.StockcardViewDetail(db.DbUtil, db.Conn, layout, 1, True, False, "1", #11/1/2026#, #11/30/2026#, _
                                                       -1, -1, "", 0, 0, 0, 0, "T2", 2)
            Assert.Equal("-1|-1|101|102", Columns(data, "MaterialID"))
        Finally
            db.Exec("DELETE FROM Report_Material_Grouping")
        End Try

        ' 31 February is not a date; the call reports this by returning False with an
        ' ArgumentOutOfRange message instead of throwing.
        Assert.False(StockCardModule.CreateStockCardForBackOffice(db.DbUtil, db.Conn, False, "1", 31, 2, 2026, 30, 11, 2026, _
                     -1, -1, "", 0, 0, 0, 0, "T2", 2, layout, data, resultText))
        Assert.Contains("ArgumentOutOfRange", resultText)
    End Sub
End Class
