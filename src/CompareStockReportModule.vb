' Builds a per-material, per-shop comparison of stock card figures against stock count documents
' for a report. StockCardViewColumn_List turns document type group tables into an ordered list of
' column descriptors. SetColumnPositionInStockCardColumnList then finds where each special kind of
' column sits in that list. GH_CompareStockcardAndStockCountDetail has StockcardSQL fill temporary
' tables, reads them into DataTables keyed by a report ID and drops the tables; it then walks
' materials, stock count dates and shops to build rows of formatted amounts.
' SetSmallAmountForCompareSaleAndWaste gathers the sale and waste totals behind the variance
' percentages as each movement amount is read.
Option Explicit On

Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Module CompareStockReportModule
    ''' <summary>
    ''' Builds the ordered column descriptors for a stock card: a Begin column, one movement column
    ''' per document type group, and an Ending column. Unless displayOnlyUpToEnding is True,
    ''' summary, sale, actual-use and unmapped columns follow. Callers depend on this order, because
    ''' SetColumnPositionInStockCardColumnList records indexes into the returned list and the amount
    ''' loops walk it in sequence. Captions come from the first row of the ending-column settings
    ''' table when it has one, and fall back to GlobalVariable texts otherwise.
    ''' </summary>
    Friend Function StockCardViewColumn_List(ByVal dbUtil As CDBUtil _
                                             , ByVal docConn As MySqlConnection _
                                             , ByVal displayOnlyUpToEnding As Boolean _
                                             ) As List(Of StockCardColumn_Data)

        ' The display form setting decides two things below: whether a transfer-in column follows
        ' the transfer group, and whether the ActualUse column is left out.
        Dim intDisplayStockForm As Integer = StockcardSQL.DisplayStockForm(dbUtil, docConn)

        ' dtGroup supplies the movement columns in its row order, and dtSaleDTGroup the sale
        ' columns. Only the first row of dtDTGroupEndingColumn is read, for custom captions and
        ' the summary-column placement flag.
        Dim dtGroup As DataTable = StockcardSQL.ListDocumentTypeGroup(dbUtil, docConn, False)
        Dim dtSaleDTGroup As DataTable = StockcardSQL.ListSaleDocumentTypeGroup(dbUtil, docConn)
        Dim dtDTGroupEndingColumn As DataTable = StockcardSQL.GetDocumentTypeGroupEndingColumn(dbUtil, docConn)

        Dim i As Integer

        Dim intTransferDTGroupID As Integer
        ' For the Doro form the transfer group ID is looked up so the movement loop can spot it.
        ' For other forms it is 0, and the loop never compares it because the form test is checked
        ' first with AndAlso.
        If intDisplayStockForm = STOCKCARDFORM_DOROFORM Then
            intTransferDTGroupID = StockcardSQL.GetTransferDocumentTypeGroupIDForDoroForm(dbUtil, docConn)
        Else
            intTransferDTGroupID = 0
        End If

        Dim stockColumnList As New List(Of StockCardColumn_Data)

        'init Column
        Dim columnName As String = ""
        ' The caption stays empty when there is no settings row or BeginingColumnName is DBNull;
        ' an empty caption, including an empty string stored in the table, then falls back to the
        ' default text.
        If dtDTGroupEndingColumn.Rows.Count <> 0 Then
            If Not IsDBNull(dtDTGroupEndingColumn.Rows(0).Item("BeginingColumnName")) Then
                columnName = CStr(dtDTGroupEndingColumn.Rows(0).Item("BeginingColumnName"))
            End If
        End If
        If columnName = "" Then
            'Set Default
            columnName = GlobalVariable.strText_StockCard_InitialAmount
        End If
        ' The Begin column carries group ID 0 and the fixed key "Begin", with its caption passed
        ' in both caption positions.
        stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(0 _
                                                                    , columnName _
                                                                    , columnName _
                                                                    , "Begin" _
                                                                    , "Begin" _
                                                                    , StockCardColumn_Data.COLUMNTYPE_INITAMOUNT _
                                                                    ))

        Dim groupHeader As String
        Dim groupName As String
        ' One movement column per dtGroup row, keyed by the row's DocumentTypeGroupID. A DBNull
        ' header or name becomes an empty string here rather than falling back to a default text.
        For i = 0 To dtGroup.Rows.Count - 1
            If Not IsDBNull(dtGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = CStr(dtGroup.Rows(i).Item("GroupHeader"))
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtGroup.Rows(i).Item("GroupName")) Then
                groupName = CStr(dtGroup.Rows(i).Item("GroupName"))
            Else
                groupName = ""
            End If
            ' The key is "StockColumn" followed by the group ID, so group 7 yields "StockColumn7".
            ' The ID is turned into text by concatenation here and by CInt for the descriptor.
            columnName = "StockColumn" & dtGroup.Rows(i).Item("DocumentTypeGroupID")
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(CInt(dtGroup.Rows(i).Item("DocumentTypeGroupID")) _
                                                                        , groupHeader _
                                                                        , groupName _
                                                                        , groupHeader _
                                                                        , columnName _
                                                                        , StockCardColumn_Data.COLUMNTYPE_STOCKMOVEMENT))

            ' Under the Doro form, the transfer group is followed at once by an extra transfer-in
            ' movement column with a fixed Thai caption. The comparison is late-bound between the
            ' row's object value and the integer ID.
            If intDisplayStockForm = STOCKCARDFORM_DOROFORM _
                            AndAlso dtGroup.Rows(i).Item("DocumentTypeGroupID") = intTransferDTGroupID Then
                'Add movement TransferIn Column
                groupHeader = "รับเข้าจากสาขา"
                groupName = "รับเข้าจากสาขา"
                ' The transfer-in column takes the negated group ID, so transfer group 5 gives ID
                ' -5 and key "StockColumn-5". Movement lookups filter on the column's
                ' DocumentTypeGroupID, so this column shows the amounts stored under that negative
                ' ID.
                columnName = "StockColumn" & (intTransferDTGroupID * -1)
                stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(intTransferDTGroupID * -1 _
                                                                            , groupHeader _
                                                                            , groupName _
                                                                            , groupHeader _
                                                                            , columnName _
                                                                            , StockCardColumn_Data.COLUMNTYPE_STOCKMOVEMENT))
            End If

        Next

        'Add Ending Column
        columnName = ""
        ' Same lookup-and-default pattern as the Begin caption, using
        ' LeftMovementColumnSummaryColumnName.
        If dtDTGroupEndingColumn.Rows.Count <> 0 Then
            If Not IsDBNull(dtDTGroupEndingColumn.Rows(0).Item("LeftMovementColumnSummaryColumnName")) Then
                columnName = CStr(dtDTGroupEndingColumn.Rows(0).Item("LeftMovementColumnSummaryColumnName"))
            End If
        End If
        If columnName = "" Then
            'Set Default
            columnName = GlobalVariable.strText_StockCard_EndingAmount
        End If
        ' The Ending column is added on every call, so callers can use its index without testing
        ' for -1.
        stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(0 _
                                                                    , columnName _
                                                                    , columnName _
                                                                    , "Ending" _
                                                                    , "Ending" _
                                                                    , StockCardColumn_Data.COLUMNTYPE_ENDINGAMOUNT))

        ' Returning here leaves only the Begin, movement and Ending columns.
        ' GH_CompareStockcardAndStockCountDetail calls with True.
        If displayOnlyUpToEnding Then
            Return stockColumnList
        End If

        ' A settings flag of 1 puts the summary column before the sale columns. When there is no
        ' settings row or the flag is 0, the block after the sale loop adds it instead. Any other
        ' number adds no summary column at all.
        If dtDTGroupEndingColumn.Rows.Count <> 0 AndAlso dtDTGroupEndingColumn.Rows(0).Item("IsAllSummaryColumnDisplayBeforeVariance") = 1 Then


            'Add All Summary Column
            columnName = ""
            If dtDTGroupEndingColumn.Rows.Count <> 0 Then
                If Not IsDBNull(dtDTGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")) Then
                    columnName = CStr(dtDTGroupEndingColumn.Rows(0).Item("AllSummaryColumnName"))
                End If
            End If
            If columnName = "" Then
                'Set Default
                columnName = GlobalVariable.strText_StockCard_AmountLeft
            End If
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(0 _
                                                               , columnName _
                                                               , columnName _
                                                               , "Summary" _
                                                               , "Summary" _
                                                               , StockCardColumn_Data.COLUMNTYPE_SUMMARYAMOUNT))

        End If


        ' Set to 1 when the summary column still has to be added after the sale columns, and 0
        ' when the earlier block has already placed it.
        Dim createSummaryColumn As Integer

        'Add Sale Column
        For i = 0 To dtSaleDTGroup.Rows.Count - 1
            If Not IsDBNull(dtSaleDTGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = CStr(dtSaleDTGroup.Rows(i).Item("GroupHeader"))
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtSaleDTGroup.Rows(i).Item("GroupName")) Then
                groupName = CStr(dtSaleDTGroup.Rows(i).Item("GroupName"))
            Else
                groupName = ""
            End If
            columnName = "StockColumn" & dtSaleDTGroup.Rows(i).Item("DocumentTypeGroupID")
            ' Sale columns follow the same key and DBNull rules as the movement columns but are
            ' typed COLUMNTYPE_SALEMOVEMENT. That type is what
            ' SetColumnPositionInStockCardColumnList records as a sale column.
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(CInt(dtSaleDTGroup.Rows(i).Item("DocumentTypeGroupID")) _
                                                                        , groupHeader _
                                                                        , groupName _
                                                                        , groupHeader _
                                                                        , columnName _
                                                                        , StockCardColumn_Data.COLUMNTYPE_SALEMOVEMENT))
        Next

        ' A missing settings row is treated like flag 0, so the summary column then lands after
        ' the sale columns with the default caption.
        If dtDTGroupEndingColumn.Rows.Count = 0 Then
            createSummaryColumn = 1
        Else
            If dtDTGroupEndingColumn.Rows(0).Item("IsAllSummaryColumnDisplayBeforeVariance") = 0 Then
                createSummaryColumn = 1
            Else
                createSummaryColumn = 0
            End If
        End If

        ' Uses the same caption lookup as the earlier summary block, so the column is identical
        ' wherever it is placed.
        If createSummaryColumn = 1 Then
            'Add All Summary Column
            columnName = ""
            If dtDTGroupEndingColumn.Rows.Count <> 0 Then
                If Not IsDBNull(dtDTGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")) Then
                    columnName = CStr(dtDTGroupEndingColumn.Rows(0).Item("AllSummaryColumnName"))
                End If
            End If
            If columnName = "" Then
                'Set Default
                columnName = GlobalVariable.strText_StockCard_AmountLeft
            End If
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(0 _
                                                               , columnName _
                                                               , columnName _
                                                               , "Summary" _
                                                               , "Summary" _
                                                               , StockCardColumn_Data.COLUMNTYPE_SUMMARYAMOUNT))
        End If

        ' Every form except Doro gets an ActualUse column, captioned from ActualUseColumnName or
        ' the default text.
        If intDisplayStockForm <> STOCKCARDFORM_DOROFORM Then
            'Add Final Amount Column
            columnName = ""
            If dtDTGroupEndingColumn.Rows.Count <> 0 Then
                If Not IsDBNull(dtDTGroupEndingColumn.Rows(0).Item("ActualUseColumnName")) Then
                    columnName = CStr(dtDTGroupEndingColumn.Rows(0).Item("ActualUseColumnName"))
                End If
            End If
            If columnName = "" Then
                'Set Default
                columnName = GlobalVariable.strText_StockCard_ActualUse
            End If
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(0 _
                                                               , columnName _
                                                               , columnName _
                                                               , "ActualUse" _
                                                               , "ActualUse" _
                                                               , StockCardColumn_Data.COLUMNTYPE_ACTUALUSE))
        End If

        'Add Mapping Column
        'Check Mapping
        If StockcardSQL.HasDocumentTypeNotInDocumentTypeGroupValue(dbUtil, docConn) Then
            ' Added only when StockcardSQL reports document types with no group mapping. Both its
            ' group ID and its type are set to COLUMNTYPE_UNKNOWNMAPPING.
            groupHeader = "Not In Mapping"
            groupName = "Not In Mapping"
            columnName = "Not In Mapping"
            stockColumnList.Add(StockCardColumn_Data.NewStockCardColumn(StockCardColumn_Data.COLUMNTYPE_UNKNOWNMAPPING _
                                                                        , groupHeader _
                                                                        , groupName _
                                                                        , groupHeader _
                                                                        , columnName _
                                                                        , StockCardColumn_Data.COLUMNTYPE_UNKNOWNMAPPING))
        End If
        ' Example with flag 0, a non-Doro form, movement groups 1 and 2 and sale group 9: Begin,
        ' StockColumn1, StockColumn2, Ending, StockColumn9, Summary, ActualUse, plus Not In
        ' Mapping when unmapped types exist.
        Return stockColumnList
    End Function
    ''' <summary>
    ''' Scans the column list once and returns, through ByRef arguments, the index of each special
    ''' column, or -1 when that kind is absent. When a kind appears more than once the last index
    ''' wins, so colSaleAmount ends on the final sale column. Example: for Begin, StockColumn1,
    ''' StockColumn2, Ending the results are init 0, start movement 1 and ending 3, with -1 for the
    ''' rest.
    ''' </summary>
    Friend Sub SetColumnPositionInStockCardColumnList(ByVal stockColumnList As List(Of StockCardColumn_Data) _
                                                      , ByRef colInitAmount As Integer _
                                                      , ByRef colStartMovementAmount As Integer _
                                                      , ByRef colEndingAmount As Integer _
                                                      , ByRef colSaleAmount As Integer _
                                                      , ByRef colSummaryAmount As Integer _
                                                      , ByRef colActualUse As Integer _
                                                      , ByRef colUnknownMapping As Integer _
                                                      )
        ' Reset first so that a kind missing from the list reads -1, the value callers test before
        ' using an index.
        colInitAmount = -1
        colEndingAmount = -1
        colStartMovementAmount = -1
        colSaleAmount = -1
        colSummaryAmount = -1
        colActualUse = -1
        colUnknownMapping = -1

        Dim column As StockCardColumn_Data
        Dim loopIndex As Integer

        For loopIndex = 0 To stockColumnList.Count - 1
            column = stockColumnList.Item(loopIndex)
            Select Case column.ColumnType
                ' Movement columns are matched only so they fall through without changing any
                ' index; callers pick them out by type while walking the list.
                Case StockCardColumn_Data.COLUMNTYPE_STOCKMOVEMENT
                ' The movement start is taken as the column right after Begin, without checking
                ' that column's type. StockCardViewColumn_List places the first movement group
                ' there when any groups exist.
                Case StockCardColumn_Data.COLUMNTYPE_INITAMOUNT
                    colInitAmount = loopIndex
                    colStartMovementAmount = loopIndex + 1
                Case StockCardColumn_Data.COLUMNTYPE_ENDINGAMOUNT
                    colEndingAmount = loopIndex
                Case StockCardColumn_Data.COLUMNTYPE_SALEMOVEMENT
                    colSaleAmount = loopIndex
                Case StockCardColumn_Data.COLUMNTYPE_SUMMARYAMOUNT
                    colSummaryAmount = loopIndex
                Case StockCardColumn_Data.COLUMNTYPE_ACTUALUSE
                    colActualUse = loopIndex

                Case StockCardColumn_Data.COLUMNTYPE_UNKNOWNMAPPING
                    colUnknownMapping = loopIndex
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Builds the compare-stock report rows and also returns the column list and the overall stock
    ''' period through ByRef arguments. It prepares temporary data through StockcardSQL, reads it
    ''' into DataTables, and then adds a row for each distinct material and each stock count date,
    ''' with one entry per shop. Each shop entry gets stock card lines (init, movements, ending) and
    ''' stock count figures: stock, counted, difference, and percentages against the sale total. On
    ''' any exception resultText gets the last step label and the exception text, the error is
    ''' logged, and an empty list is returned.
    ''' </summary>
    Friend Function GH_CompareStockcardAndStockCountDetail(ByVal dbUtil As CDBUtil _
                                                       , ByVal docConn As MySqlConnection _
                                                       , ByVal isForSummaryCompareReport As Boolean _
                                                       , ByVal stockCountDocType As Integer _
                                                       , ByVal groupOfInvID As String _
                                                       , ByVal dateFrom As Date _
                                                       , ByVal dateTo As Date _
                                                       , ByVal orderingType As Integer _
                                                       , ByVal orderGroup As Integer _
                                                       , ByVal orderDept As Integer _
                                                       , ByVal orderMaterial As Integer _
                                                       , ByVal showMaterialGroupAndDeptHeader As Boolean _
                                                       , ByVal reportID As String _
                                                       , ByVal numberDecimalInFormat As Integer _
                                                       , ByRef stockStartDate As Date _
                                                       , ByRef stockEndDate As Date _
                                                       , ByRef stockCardColumnList As List(Of StockCardColumn_Data) _
                                                       , ByRef resultText As String _
                                                       ) As List(Of CompareStock_Report_Data)

        ' strMsgHeader is updated before each stage so the catch block can report where a failure
        ' happened.
        Dim strMsgHeader As String = "Start Function"

        Dim docSaleCheck As Boolean = True

        Dim column As StockCardColumn_Data

        Dim loopIndex As Integer

        Dim colInitAmount As Integer
        Dim colEndingAmount As Integer
        Dim colStartMovementAmount As Integer

        Dim colSaleAmount As Integer
        Dim colSummaryAmount As Integer
        Dim colActualUse As Integer
        Dim colUnknownMapping As Integer

        Dim initAmount As Decimal
        Dim movementAmount As Decimal
        Dim actualUseAmount As Decimal
        Dim amountLeft As Decimal
        ' All amounts are held in the material's small unit; they are divided by unitSmallRatio
        ' only to build display text and the rounded percentages.
        Dim compareSaleAmount As Decimal
        Dim compareWasteAmount As Decimal
        Dim compareSaleSmallAmount As Decimal
        Dim variantSmallAmount As Decimal

        Dim docTypeGroupForCompare As Integer
        ' docTypeGroupForCompare is the single group whose movements make up the sale total.
        ' docTypeGroupForWaste lists the groups whose movements make up the waste total.
        Dim docTypeGroupForWaste() As Integer

        Dim dtTable_MaterialDetail As DataTable
        Dim dtTable_Unit As DataTable
        Dim dtTable_StockcardInitData As DataTable
        Dim dtTable_MovementData As DataTable
        Dim dtTable_SaleData As DataTable
        Dim dtTable_StockCountDate As DataTable
        Dim dtTable_StockCountDetail As DataTable
        Dim dtTable_Shop As DataTable

        Dim intLastMaterialID As Integer
        Dim intLastMaterialGroup As Integer
        Dim intLastDept As Integer
        Dim stockcardRow As CompareStock_Report_Data
        Dim compareStockList As New List(Of CompareStock_Report_Data)
        Dim foundRow() As DataRow
        Dim compareStockShop As CompareStock_DisplayByShop_Data

        Dim strSQLFilter As String
        Dim strMaterialQtyFormat As String
        Dim strDisplayText As String
        Dim unitSmallRatio As Decimal
        Dim strUnitName As String

        Dim rowIndex As Integer
        Dim materialRowIndex As Integer
        Dim shopRowIndex As Integer

        ' The ByRef outputs are reset before the Try, so a failure before they are replaced still
        ' leaves an empty column list and MinValue dates.
        stockCardColumnList = New List(Of StockCardColumn_Data)
        stockStartDate = Date.MinValue
        stockEndDate = Date.MinValue

        Try

            'Note : InventoryID(Shop) Need To Be ShopID(ProductLevelID) 
            '       Because InventoryID(Shop) And ShopID(ProductLevelID) Are Important In Step Calculate Data
            'Insert Data To Temp Before Getting Data
            StockcardSQL.GH_CalculateDataToSummaryMaterialPerDocumentType(dbUtil, docConn, dateFrom, dateTo, groupOfInvID, False, "")

            ' True limits the columns to Begin, movements and Ending, so only the init,
            ' movement-start and ending positions come back different from -1.
            stockCardColumnList = StockCardViewColumn_List(dbUtil, docConn, True)

            SetColumnPositionInStockCardColumnList(stockCardColumnList _
                                        , colInitAmount _
                                        , colStartMovementAmount _
                                        , colEndingAmount _
                                        , colSaleAmount _
                                        , colSummaryAmount _
                                        , colActualUse _
                                        , colUnknownMapping _
                                        )

            ' Built before the reads below, which all pass the same reportID.
            strMsgHeader = "Create Temp Table For Compare StockCard/ StockCount: "
            'Create Temp Table For Compare StockCard/ StockCount
            StockcardSQL.GH_CreateStockcardWeeklyCountSummaryTempTable(dbUtil, docConn, isForSummaryCompareReport, stockCountDocType, groupOfInvID, dateFrom, dateTo, 1, reportID, orderingType, orderGroup, orderDept, orderMaterial)

            ' Every DataTable below is held in memory for the loops; later lookups run
            ' DataTable.Select on these copies rather than issuing new queries.
            strMsgHeader = "Get Data To Data Table : "

            'Get Material Detail
            dtTable_MaterialDetail = StockcardSQL.GH_ListMaterialDetailForCompareStock(dbUtil, docConn, reportID)

            'Get Material Unit Data
            dtTable_Unit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)

            'Get StockcardCountDate
            dtTable_StockCountDate = StockcardSQL.GH_ListStockCountDate(dbUtil, docConn, reportID)

            'Get Shop Data
            dtTable_Shop = StockcardSQL.ListShopData(dbUtil, docConn, groupOfInvID)

            'Get Stockcard Init Data
            dtTable_StockcardInitData = StockcardSQL.GH_StockcardInitAmount(dbUtil, docConn, reportID)


            'Get Movement Data
            dtTable_MovementData = StockcardSQL.GH_StockcardMovementAmountDetail(dbUtil, docConn, reportID)

            'Get Sale Data
            dtTable_SaleData = StockcardSQL.GH_StockcardSaleAmountDetail(dbUtil, docConn, reportID)

            'Get Stockcount Data
            dtTable_StockCountDetail = StockcardSQL.GH_StockCountDetail(dbUtil, docConn, reportID)

            ' Starts as an empty array so that the waste loop in
            ' SetSmallAmountForCompareSaleAndWaste runs zero times if no waste groups are filled
            ' in.
            ReDim docTypeGroupForWaste(-1)
            ' The returned group ID is the one summed into compareSaleAmount. docTypeGroupForWaste
            ' receives the groups summed into compareWasteAmount.
            docTypeGroupForCompare = StockcardSQL.GH_GetDocumentTypeGroupForCompare(dbUtil, docConn, docTypeGroupForWaste)

            'Remove Temp Table
            StockcardSQL.DropGHStockcardSummaryTempTable(dbUtil, docConn, reportID)
            ' The temp tables are dropped only after every DataTable above has been read, and all
            ' later work uses those in-memory copies.
            StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

            strMsgHeader = "Get Real Stock Start/ End Date"

            ' Finds the earliest StockStartDate and the latest StockEndDate over all count dates;
            ' the first row seeds both because MinValue marks them as unset. Example: periods from
            ' day 1 to 7 and from day 8 to 14 give a start on day 1 and an end on day 14. With no
            ' rows both stay MinValue and fall back to dateFrom and dateTo at the end.
            For loopIndex = 0 To dtTable_StockCountDate.Rows.Count - 1
                If stockStartDate = Date.MinValue Then
                    stockStartDate = CDate(dtTable_StockCountDate.Rows(loopIndex).Item("StockStartDate"))
                End If
                If stockEndDate = Date.MinValue Then
                    stockEndDate = CDate(dtTable_StockCountDate.Rows(loopIndex).Item("StockEndDate"))
                End If
                If stockStartDate > dtTable_StockCountDate.Rows(loopIndex).Item("StockStartDate") Then
                    stockStartDate = CDate(dtTable_StockCountDate.Rows(loopIndex).Item("StockStartDate"))
                End If
                If stockEndDate < dtTable_StockCountDate.Rows(loopIndex).Item("StockEndDate") Then
                    stockEndDate = CDate(dtTable_StockCountDate.Rows(loopIndex).Item("StockEndDate"))
                End If
            Next loopIndex

            strMsgHeader = "Insert Data To DataTable"

            ' The quantity format comes from settings. When it is empty, it is built as "#,##0."
            ' plus one "#" per decimal, so numberDecimalInFormat 2 gives "#,##0.##" and 0 gives
            ' "#,##0.". The same format is also used for the percentage text.
            strMaterialQtyFormat = StockcardSQL.GetMaterialQtyFormat(dbUtil, docConn)
            If strMaterialQtyFormat = "" Then
                strMaterialQtyFormat = "#,##0."
                For loopIndex = 0 To numberDecimalInFormat - 1
                    strMaterialQtyFormat = strMaterialQtyFormat & "#"
                Next
            End If

            'Insert Material Detail
            intLastMaterialID = 0
            intLastMaterialGroup = 0
            strUnitName = ""

            ' Each pass handles one distinct material. Only rows that repeat the MaterialID of the
            ' row just handled are skipped, so this depends on each material's rows sitting
            ' together in dtTable_MaterialDetail.
            For materialRowIndex = 0 To dtTable_MaterialDetail.Rows.Count - 1

                strMsgHeader = "Gent Material Init (Index = " & materialRowIndex & ") "
                'Get New Material
                Do While intLastMaterialID = dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialID")
                    ' Visual Basic allows the For counter to be advanced inside the loop, and the
                    ' For statement then steps on from the advanced index. Running past the last
                    ' row uses Exit For, which leaves the material loop and ends the processing.
                    materialRowIndex = materialRowIndex + 1
                    If materialRowIndex >= dtTable_MaterialDetail.Rows.Count Then
                        Exit For
                    End If
                Loop

                strMsgHeader = "Get New Material : MaterialID = " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialID")
                ' intLastMaterialID starts at 0, so the first row is skipped only if its
                ' MaterialID is 0.
                intLastMaterialID = CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialID"))

                ' Group and department header rows are only considered when orderingType is 0.
                If orderingType = 0 Then
                    ' A change of MaterialGroupID starts a new group. The header row, when shown,
                    ' has -1 for department and material, a ratio of 0, no date, and shop entries
                    ' with no amounts.
                    If intLastMaterialGroup <> dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupID") Then
                        strMsgHeader = "Get New Material Group : GroupName = " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupName")

                        If showMaterialGroupAndDeptHeader = True Then
                            stockcardRow = New CompareStock_Report_Data

                            stockcardRow.MaterialData = MaterialForDisplayStock_Data.NewMaterialDataForDisplayStockcard(CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupID")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupCode")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupName")) _
                                                                                              , -1, "", "", -1, "", "", "", 0, Nothing _
                                                                                              )

                            ' Header rows still get one shop entry per shop in shop order, so
                            ' every row in the list has the same shop layout.
                            For shopRowIndex = 0 To dtTable_Shop.Rows.Count - 1
                                compareStockShop = CompareStock_DisplayByShop_Data.NewCompareStockByShopData(CInt(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelID")) _
                                                                                                                , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelCode")) _
                                                                                                                , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelName")) _
                                                                                                                )

                                stockcardRow.CompareStockPerShopList.Add(compareStockShop)
                            Next

                            compareStockList.Add(stockcardRow)
                        End If

                        ' The tracker is updated whether or not header rows are shown, so turning
                        ' headers off does not change which material rows are produced.
                        intLastMaterialGroup = CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupID"))

                    End If

                    ' A department header is added whenever MaterialDeptID differs from the
                    ' previous material's, separately from the group check. intLastDept begins at
                    ' its default of 0.
                    If intLastDept <> dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptID") Then
                        strMsgHeader = "Get New Material Dept : DeptName = " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptName")

                        If showMaterialGroupAndDeptHeader = True Then
                            stockcardRow = New CompareStock_Report_Data

                            ' The department header carries the group and department identifiers,
                            ' with the material fields set to -1 or left empty.
                            stockcardRow.MaterialData = MaterialForDisplayStock_Data.NewMaterialDataForDisplayStockcard(CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupID")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupCode")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupName")) _
                                                                                              , CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptID")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptCode")) _
                                                                                              , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptName")) _
                                                                                              , -1, "", "", "", 0, Nothing _
                                                                                              )

                            For shopRowIndex = 0 To dtTable_Shop.Rows.Count - 1
                                compareStockShop = CompareStock_DisplayByShop_Data.NewCompareStockByShopData(CInt(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelID")) _
                                                                                                                , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelCode")) _
                                                                                                                , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelName")) _
                                                                                                                )

                                stockcardRow.CompareStockPerShopList.Add(compareStockShop)
                            Next

                            compareStockList.Add(stockcardRow)
                        End If

                        ' Like the group tracker, the department tracker moves on even when
                        ' headers are hidden.
                        intLastDept = CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptID"))
                    End If

                End If

                '********* Start - Get Unit
                foundRow = dtTable_Unit.Select("MaterialID = " & intLastMaterialID)
                ' When a unit row exists, amounts are shown in the large unit by dividing by
                ' UnitSmallRatio. Without one, the small unit name is shown and the ratio is 1, so
                ' values appear unchanged. Example: a ratio of 1000 turns 2500 small units into
                ' 2.5.
                If foundRow.Length <> 0 Then
                    unitSmallRatio = CDec(foundRow(0).Item("UnitSmallRatio"))
                    strUnitName = CStr(foundRow(0).Item("UnitLargeName"))
                Else
                    strUnitName = CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("UnitSmallName"))
                    unitSmallRatio = 1
                End If

                '********* End - Get Unit
                For rowIndex = 0 To dtTable_StockCountDate.Rows.Count - 1
                    ' One report row is made per stock count date for this material, so a material
                    ' checked against three count dates produces three rows, each with its own
                    ' shop entries.
                    stockcardRow = New CompareStock_Report_Data

                    ' The row's DocumentDate is the StockCountWeekDate, and its day, month and
                    ' year are the keys used in every lookup below.
                    stockcardRow.MaterialData = MaterialForDisplayStock_Data.NewMaterialDataForDisplayStockcard(CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupID")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupCode")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialGroupName")) _
                                                                                      , CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptID")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptCode")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialDeptName")) _
                                                                                      , CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialID")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialCode")) _
                                                                                      , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialName")) _
                                                                                      , strUnitName _
                                                                                      , unitSmallRatio _
                                                                                      , CDate(dtTable_StockCountDate.Rows(rowIndex).Item("StockCountWeekDate")) _
                                                                                      )

                    ' The row is added to the result before its shop entries are filled; the
                    ' entries are attached through its CompareStockPerShopList as they are
                    ' created.
                    compareStockList.Add(stockcardRow)


                    'Add Data For Each Shop
                    For shopRowIndex = 0 To dtTable_Shop.Rows.Count - 1
                        ' The filters below match compareStockShop.InventoryID against the
                        ' ProductLevelID column, so the entry's InventoryID must equal the shop's
                        ' ProductLevelID passed here.
                        compareStockShop = CompareStock_DisplayByShop_Data.NewCompareStockByShopData(CInt(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelID")) _
                                                                                                        , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelCode")) _
                                                                                                        , CStr(dtTable_Shop.Rows(shopRowIndex).Item("ProductLevelName")) _
                                                                                                        )

                        stockcardRow.CompareStockPerShopList.Add(compareStockShop)

                        ' Each shop entry gets a fresh list, and the stock card lines are appended
                        ' in column order: init, each movement, then ending.
                        compareStockShop.StockCardList = New List(Of StockCard_Data)

                        ' Sale and waste totals are kept per material, count date and shop, so
                        ' they restart at zero for every shop entry.
                        compareSaleAmount = 0
                        compareWasteAmount = 0

                        ' The DataTable.Select filter is built only from integers and date parts.
                        ' A missing row and a DBNull InitAmount both count as an opening amount of
                        ' 0.
                        strSQLFilter = "MaterialID = " & stockcardRow.MaterialData.MaterialID _
                                        & " AND ProductLevelID = " & compareStockShop.InventoryID & " AND StockCountDay = " & stockcardRow.MaterialData.DocumentDate.Day _
                                        & " AND StockCountMonth = " & stockcardRow.MaterialData.DocumentDate.Month _
                                        & " AND StockCountYear = " & stockcardRow.MaterialData.DocumentDate.Year
                        'Select Stockcard Init By Shop 
                        foundRow = dtTable_StockcardInitData.Select(strSQLFilter)
                        'Get InitAmount
                        If foundRow.Length = 0 Then
                            initAmount = 0
                        Else
                            If Not IsDBNull(foundRow(0).Item("InitAmount")) Then
                                initAmount = CDec(foundRow(0).Item("InitAmount"))
                            Else
                                initAmount = 0
                            End If
                        End If

                        strDisplayText = Format(initAmount / unitSmallRatio, strMaterialQtyFormat)

                        ' The init line uses the Begin column's group name and keeps the unrounded
                        ' small amount beside its display text.
                        If colInitAmount <> -1 Then
                            'Add Init Amount To Table
                            compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(stockCardColumnList.Item(colInitAmount).ColumnGroupName _
                                                                                                   , StockCardColumn_Data.COLUMNTYPE_INITAMOUNT _
                                                                                               , strDisplayText _
                                                                                               , initAmount _
                                                                                               ))
                        End If

                        strMsgHeader = "Insert Material Movement Into StockCard : " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialName")
                        'Insert Movement Amount
                        amountLeft = 0
                        ' amountLeft collects the movement total for this shop and date.
                        ' actualUseAmount collects the part whose movement row has a positive
                        ' ActualCost.
                        actualUseAmount = 0
                        'Insert Movement Amount
                        For Each column In stockCardColumnList
                            ' Only movement columns are handled here; Begin and Ending get their
                            ' lines outside this loop, and this column list has no sale or summary
                            ' columns.
                            Select Case column.ColumnType
                                Case StockCardColumn_Data.COLUMNTYPE_STOCKMOVEMENT
                                    ' Only the first row matching the group, material, shop and
                                    ' count date is used, and no match or a DBNull amount reads as
                                    ' 0.
                                    strSQLFilter = "DocumentTypeGroupID = " & column.DocumentTypeGroupID _
                                                        & " AND MaterialID = " & stockcardRow.MaterialData.MaterialID _
                                                        & " AND ProductLevelID = " & compareStockShop.InventoryID _
                                                        & " AND StockCountDay = " & stockcardRow.MaterialData.DocumentDate.Day _
                                                        & " AND StockCountMonth = " & stockcardRow.MaterialData.DocumentDate.Month _
                                                        & " AND StockCountYear = " & stockcardRow.MaterialData.DocumentDate.Year
                                    foundRow = dtTable_MovementData.Select(strSQLFilter)

                                    If foundRow.Length = 0 Then
                                        movementAmount = 0
                                    Else
                                        If Not IsDBNull(foundRow(0).Item("MovementAmount")) Then
                                            movementAmount = CDec(foundRow(0).Item("MovementAmount"))
                                        Else
                                            movementAmount = 0
                                        End If
                                    End If

                                    ' The display text is in the large unit while the stored value
                                    ' stays in small units, so the totals below are summed from
                                    ' unrounded amounts.
                                    strDisplayText = Format(movementAmount / unitSmallRatio, strMaterialQtyFormat)

                                    'Add Movement(In/ Out/ Check) Amount To data Table
                                    compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(column.ColumnGroupName _
                                                                                                       , column.ColumnType _
                                                                                                       , strDisplayText _
                                                                                                       , movementAmount _
                                                                                                       ))

                                    ' Amounts are added as stored, signs included, so a movement
                                    ' of -30 lowers the running total by 30.
                                    amountLeft = amountLeft + movementAmount

                                    If foundRow.Length > 0 Then
                                        ' foundRow still holds the movement row here, so
                                        ' ActualCost comes from the same row as the amount; when
                                        ' there is no row, nothing is added.
                                        If foundRow(0).Item("ActualCost") > 0 Then
                                            actualUseAmount = actualUseAmount + movementAmount
                                        End If
                                    End If

                                    'Calculate compareSmallAmount
                                    SetSmallAmountForCompareSaleAndWaste(column.DocumentTypeGroupID _
                                                                         , movementAmount _
                                                                         , docTypeGroupForCompare _
                                                                         , docTypeGroupForWaste _
                                                                         , compareSaleAmount _
                                                                         , compareWasteAmount _
                                                                         )

                            End Select
                        Next

                        'Calculate Display Text
                        amountLeft = amountLeft + initAmount
                        ' Ending equals the opening amount plus all movements. For example, init
                        ' 100 with movements of 50 and -30 gives 120, shown as 0.12 with a ratio
                        ' of 1000.
                        strDisplayText = Format(amountLeft / unitSmallRatio, strMaterialQtyFormat)
                        ' colEndingAmount is never -1 here because StockCardViewColumn_List adds
                        ' the Ending column on every call.
                        compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(stockCardColumnList.Item(colEndingAmount).ColumnGroupName _
                                                                       , stockCardColumnList.Item(colEndingAmount).ColumnType _
                                                                       , strDisplayText _
                                                                       , amountLeft _
                                                                       ))

                        If docSaleCheck = False Then

                            strMsgHeader = "Insert Material Sale Detail Into StockCard : " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialName")
                            'Insert Sale Amount
                            For Each column In stockCardColumnList
                                Select Case column.ColumnType
                                    Case StockCardColumn_Data.COLUMNTYPE_SALEMOVEMENT
                                        strSQLFilter = "DocumentTypeGroupID = " & column.DocumentTypeGroupID _
                                                & " AND MaterialID = " & stockcardRow.MaterialData.MaterialID _
                                                & " AND ProductLevelID = " & compareStockShop.InventoryID _
                                                & " AND StockCountDay = " & stockcardRow.MaterialData.DocumentDate.Day _
                                                & " AND StockCountMonth = " & stockcardRow.MaterialData.DocumentDate.Month _
                                                & " AND StockCountYear = " & stockcardRow.MaterialData.DocumentDate.Year
                                        foundRow = dtTable_SaleData.Select(strSQLFilter)

                                        If foundRow.Length = 0 Then
                                            movementAmount = 0
                                        Else
                                            If Not IsDBNull(foundRow(0).Item("MovementAmount")) Then
                                                movementAmount = CDec(foundRow(0).Item("MovementAmount"))
                                            Else
                                                movementAmount = 0
                                            End If
                                        End If

                                        strDisplayText = Format(movementAmount / unitSmallRatio, strMaterialQtyFormat)

                                        compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(column.ColumnGroupName _
                                                                                 , column.ColumnType _
                                                                                 , strDisplayText _
                                                                                 , movementAmount _
                                                                                 ))
                                        amountLeft = amountLeft + movementAmount

                                        If foundRow.Length > 0 Then
                                            If foundRow(0).Item("ActualCost") > 0 Then
                                                actualUseAmount = actualUseAmount + movementAmount
                                            End If
                                        End If

                                        'Calculate compareSmallAmount
                                        SetSmallAmountForCompareSaleAndWaste(column.DocumentTypeGroupID _
                                                                             , movementAmount _
                                                                             , docTypeGroupForCompare _
                                                                             , docTypeGroupForWaste _
                                                                             , compareSaleAmount _
                                                                             , compareWasteAmount _
                                                                             )

                                End Select
                            Next

                            If colSummaryAmount <> -1 Then
                                'Calculate Display Text
                                strDisplayText = Format(amountLeft / unitSmallRatio, strMaterialQtyFormat)  'Summary Of Column From All To Left
                                compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(stockCardColumnList.Item(colSummaryAmount).ColumnGroupName _
                                                               , stockCardColumnList.Item(colSummaryAmount).ColumnType _
                                                               , strDisplayText _
                                                               , amountLeft _
                                                               ))
                            End If

                            If colActualUse <> -1 Then
                                'Add Actual Use Column
                                strDisplayText = Format(actualUseAmount / unitSmallRatio, strMaterialQtyFormat)
                                compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(stockCardColumnList.Item(colActualUse).ColumnGroupName _
                                                               , stockCardColumnList.Item(colActualUse).ColumnType _
                                                               , strDisplayText _
                                                               , actualUseAmount _
                                                               ))
                            End If

                            If colUnknownMapping <> -1 Then
                                'Add Mapping Column

                                strSQLFilter = "DocumentTypeGroupID = " & StockCardColumn_Data.COLUMNTYPE_UNKNOWNMAPPING _
                                                    & " AND MaterialID = " & stockcardRow.MaterialData.MaterialID _
                                                    & " AND ProductLevelID = " & compareStockShop.InventoryID _
                                                    & " AND StockCountDay = " & stockcardRow.MaterialData.DocumentDate.Day _
                                                    & " AND StockCountMonth = " & stockcardRow.MaterialData.DocumentDate.Month _
                                                    & " AND StockCountYear = " & stockcardRow.MaterialData.DocumentDate.Year
                                foundRow = dtTable_MovementData.Select(strSQLFilter)
                                If foundRow.Length > 0 Then
                                    If Not IsDBNull(foundRow(0).Item("MovementAmount")) Then
                                        movementAmount = CDec(foundRow(0).Item("MovementAmount"))
                                    Else
                                        movementAmount = 0
                                    End If

                                    strDisplayText = Format(movementAmount / unitSmallRatio, strMaterialQtyFormat)

                                    compareStockShop.StockCardList.Add(StockCard_Data.NewStockCardData(stockCardColumnList.Item(colUnknownMapping).ColumnGroupName _
                                                             , StockCardColumn_Data.COLUMNTYPE_UNKNOWNMAPPING _
                                                             , strDisplayText _
                                                             , movementAmount _
                                                             ))
                                    amountLeft = amountLeft + movementAmount
                                End If
                            End If

                            'All Value Are In Small Unit
                            compareStockShop.StockCard_AmountInLargeUnit = UtilModule.MaterialAmountInLargeUnit(dtTable_MaterialDetail, materialRowIndex _
                                                                               , CInt(dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialID")) _
                                                                               , amountLeft _
                                                                               , CStr(dtTable_MaterialDetail.Rows(materialRowIndex).Item("UnitSmallName")) _
                                                                               , strMaterialQtyFormat)
                        End If

                        'Insert Material From Stock Count
                        strMsgHeader = "Insert Material From Stock Count : " & dtTable_MaterialDetail.Rows(materialRowIndex).Item("MaterialName")
                        ' The count row is found using the same material, shop and count-date keys
                        ' as the stock card data.
                        strSQLFilter = "MaterialID = " & stockcardRow.MaterialData.MaterialID _
                                                & " AND ProductLevelID = " & compareStockShop.InventoryID _
                                                & " AND StockCountDay = " & stockcardRow.MaterialData.DocumentDate.Day _
                                                & " AND StockCountMonth = " & stockcardRow.MaterialData.DocumentDate.Month _
                                                & " AND StockCountYear = " & stockcardRow.MaterialData.DocumentDate.Year
                        foundRow = dtTable_StockCountDetail.Select(strSQLFilter)

                        ' Each shop entry shows the period of the current count-date row, not the
                        ' overall range returned through stockStartDate and stockEndDate.
                        compareStockShop.StockCountData.StockCardStartDate = CDate(dtTable_StockCountDate.Rows(rowIndex).Item("StockStartDate"))
                        compareStockShop.StockCountData.StockCardEndDate = CDate(dtTable_StockCountDate.Rows(rowIndex).Item("StockEndDate"))

                        ' Without a count row every display field reads "N/A" and every number is
                        ' 0, so the entry shows only its stock card lines.
                        If foundRow.Length = 0 Then
                            compareStockShop.StockCountData.StockCountDate = Nothing
                            compareStockShop.StockCountData.Display_StockAmount = "N/A"
                            compareStockShop.StockCountData.Display_CountAmount = "N/A"
                            compareStockShop.StockCountData.Display_DiffAmount = "N/A"
                            compareStockShop.StockCountData.Display_CompareWithSaleAmountPercent = "N/A"
                            compareStockShop.StockCountData.Display_CompareWithStockAndSalePercent = "N/A"
                            compareStockShop.StockCountData.Display_CompareWithWasteAndSalePercent = "N/A"

                            compareStockShop.StockCountData.StockCountNote = ""
                            compareStockShop.StockCountData.StockSmallAmount = 0
                            compareStockShop.StockCountData.CountSmallAmount = 0
                            compareStockShop.StockCountData.DiffSmallAmount = 0
                            compareStockShop.StockCountData.CompareWithSaleSmallAmount = 0
                            compareStockShop.StockCountData.CompareWithWasteSmallAmount = 0
                            compareStockShop.StockCountData.CompareWithSaleSmallAmountPercent = 0
                            compareStockShop.StockCountData.CompareWithStockAndSaleSmallAmountPercent = 0
                            compareStockShop.StockCountData.CompareWithWasteAndSaleSmallAmountPercent = 0
                        Else
                            ' The count document's own date is kept separately from the week date
                            ' used as the lookup key.
                            compareStockShop.StockCountData.StockCountDate = CDate(foundRow(0).Item("DocumentDate"))
                            ' A DBNull Remark is replaced with an empty string in the DataTable
                            ' row itself before it is read.
                            If IsDBNull(foundRow(0).Item("Remark")) Then
                                foundRow(0).Item("Remark") = ""
                            End If
                            compareStockShop.StockCountData.StockCountNote = CStr(foundRow(0).Item("Remark"))
                            ' CountSmallAmount is taken from UnitSmallAmount as stored, with no
                            ' ratio applied.
                            compareStockShop.StockCountData.CountSmallAmount = CDec(foundRow(0).Item("UnitSmallAmount"))

                            ' StockSmallAmount is derived from ProductDiscount and ProductAmount
                            ' case by case. It is 0 when ProductDiscount is 0, equals the counted
                            ' amount when the two are equal, and otherwise is ProductDiscount
                            ' scaled by UnitSmallAmount over ProductAmount. Example: ProductAmount
                            ' 4, ProductDiscount 3 and UnitSmallAmount 4000 give 3 * 1000 = 3000.
                            If foundRow(0).Item("ProductDiscount") = 0 Then
                                compareStockShop.StockCountData.StockSmallAmount = 0
                            ElseIf foundRow(0).Item("ProductAmount") = foundRow(0).Item("ProductDiscount") Then
                                compareStockShop.StockCountData.StockSmallAmount = compareStockShop.StockCountData.CountSmallAmount
                            ElseIf foundRow(0).Item("ProductAmount") <> 0 Then
                                compareStockShop.StockCountData.StockSmallAmount = foundRow(0).Item("ProductDiscount") * (foundRow(0).Item("UnitSmallAmount") / foundRow(0).Item("ProductAmount"))
                            Else
                                ' Reached when ProductAmount is 0 and ProductDiscount is not,
                                ' where the proportional case would divide by zero. Instead,
                                ' UtilModule converts ProductDiscount to small units using the
                                ' row's UnitID.
                                compareStockShop.StockCountData.StockSmallAmount = UtilModule.MaterialAmountToSmallAmount(dtTable_MaterialDetail _
                                                                        , stockcardRow.MaterialData.MaterialID _
                                                                        , CDec(foundRow(0).Item("ProductDiscount")) _
                                                                        , CInt(foundRow(0).Item("UnitID")) _
                                                                        )
                            End If

                            ' The difference is counted minus stock: 4000 counted against 3000 in
                            ' stock gives 1000.
                            compareStockShop.StockCountData.DiffSmallAmount = compareStockShop.StockCountData.CountSmallAmount - compareStockShop.StockCountData.StockSmallAmount
                            ' The sale and waste totals are the ones
                            ' SetSmallAmountForCompareSaleAndWaste gathered from this shop's
                            ' movement columns for this count date.
                            compareStockShop.StockCountData.CompareWithSaleSmallAmount = compareSaleAmount
                            compareStockShop.StockCountData.CompareWithWasteSmallAmount = compareWasteAmount

                            ' Each percentage is divided by the absolute sale total so that a
                            ' negative sale does not flip its sign. Example: a sale total of -5000
                            ' with diff 1000 gives 20, with count 4000 gives 80, and with waste
                            ' -500 gives -10.
                            If compareStockShop.StockCountData.CompareWithSaleSmallAmount <> 0 Then
                                compareStockShop.StockCountData.CompareWithSaleSmallAmountPercent = (compareStockShop.StockCountData.DiffSmallAmount * 100) / Math.Abs(compareStockShop.StockCountData.CompareWithSaleSmallAmount)
                                compareStockShop.StockCountData.CompareWithStockAndSaleSmallAmountPercent = (compareStockShop.StockCountData.CountSmallAmount * 100) / Math.Abs(compareStockShop.StockCountData.CompareWithSaleSmallAmount)
                                compareStockShop.StockCountData.CompareWithWasteAndSaleSmallAmountPercent = (compareStockShop.StockCountData.CompareWithWasteSmallAmount * 100) / Math.Abs(compareStockShop.StockCountData.CompareWithSaleSmallAmount)

                                ' The three percentages are computed again from large-unit figures
                                ' rounded through strMaterialQtyFormat, so they agree with the
                                ' numbers shown. These values replace the ones set just above,
                                ' unless the sale total rounds to 0 there: then the small-unit ones
                                ' stay. Example with ratio 1000 and format "#,##0.##": diff 1234
                                ' becomes 1.23, sale -4567 becomes -4.57, and the percent is 123 /
                                ' 4.57, about 26.91.
                                compareSaleSmallAmount = CDec(Format(compareStockShop.StockCountData.CompareWithSaleSmallAmount / unitSmallRatio, strMaterialQtyFormat))
                                If compareSaleSmallAmount <> 0 Then
                                    variantSmallAmount = CDec(Format(compareStockShop.StockCountData.DiffSmallAmount / unitSmallRatio, strMaterialQtyFormat))
                                    compareStockShop.StockCountData.CompareWithSaleSmallAmountPercent = (variantSmallAmount * 100) / Math.Abs(compareSaleSmallAmount)

                                    variantSmallAmount = CDec(Format(compareStockShop.StockCountData.CountSmallAmount / unitSmallRatio, strMaterialQtyFormat))
                                    compareStockShop.StockCountData.CompareWithStockAndSaleSmallAmountPercent = (variantSmallAmount * 100) / Math.Abs(compareSaleSmallAmount)

                                    variantSmallAmount = CDec(Format(compareStockShop.StockCountData.CompareWithWasteSmallAmount / unitSmallRatio, strMaterialQtyFormat))
                                    compareStockShop.StockCountData.CompareWithWasteAndSaleSmallAmountPercent = (variantSmallAmount * 100) / Math.Abs(compareSaleSmallAmount)
                                End If
                            Else
                                ' A zero sale total leaves all three percentages at 0, and their
                                ' display text becomes "N/A" below.
                                compareStockShop.StockCountData.CompareWithSaleSmallAmountPercent = 0
                                compareStockShop.StockCountData.CompareWithStockAndSaleSmallAmountPercent = 0
                                compareStockShop.StockCountData.CompareWithWasteAndSaleSmallAmountPercent = 0
                            End If

                            ' Display amounts are divided by the unit ratio and formatted with the
                            ' quantity format, and the percentages below reuse that same format
                            ' before " %" is appended.
                            compareStockShop.StockCountData.Display_StockAmount = Format(compareStockShop.StockCountData.StockSmallAmount / unitSmallRatio, strMaterialQtyFormat)
                            compareStockShop.StockCountData.Display_CountAmount = Format(compareStockShop.StockCountData.CountSmallAmount / unitSmallRatio, strMaterialQtyFormat)
                            compareStockShop.StockCountData.Display_DiffAmount = Format(compareStockShop.StockCountData.DiffSmallAmount / unitSmallRatio, strMaterialQtyFormat)

                            If compareStockShop.StockCountData.CompareWithSaleSmallAmount = 0 Then
                                compareStockShop.StockCountData.Display_CompareWithSaleAmountPercent = "N/A"
                                compareStockShop.StockCountData.Display_CompareWithStockAndSalePercent = "N/A"
                                compareStockShop.StockCountData.Display_CompareWithWasteAndSalePercent = "N/A"
                            Else
                                ' Percentages go through the quantity format, so with "#,##0.##" a
                                ' value of 26.9146 shows as "26.91 %".
                                compareStockShop.StockCountData.Display_CompareWithSaleAmountPercent = Format(compareStockShop.StockCountData.CompareWithSaleSmallAmountPercent, strMaterialQtyFormat) & " %"
                                compareStockShop.StockCountData.Display_CompareWithStockAndSalePercent = Format(compareStockShop.StockCountData.CompareWithStockAndSaleSmallAmountPercent, strMaterialQtyFormat) & " %"
                                compareStockShop.StockCountData.Display_CompareWithWasteAndSalePercent = Format(compareStockShop.StockCountData.CompareWithWasteAndSaleSmallAmountPercent, strMaterialQtyFormat) & " %"
                            End If

                        End If
                    Next
                Next
            Next

            ' Comparing a Date to Nothing tests for Date.MinValue, so when no count dates were
            ' found the period falls back to the requested dateFrom and dateTo.
            If stockStartDate = Nothing Then
                stockStartDate = dateFrom
            End If
            If stockEndDate = Nothing Then
                stockEndDate = dateTo
            End If

            ' An empty resultText tells the caller the run succeeded.
            resultText = ""

            Return compareStockList

        Catch ex As Exception
            ' resultText joins the last step label and the full exception text, and
            ' InsertErrorDetail writes the same text.
            resultText = strMsgHeader & vbLf & ex.ToString
            StockcardSQL.InsertErrorDetail(dbUtil, docConn, "GH_CompareStockCardAndStockcountDetail Error : " & resultText)

            ' Rows built before the failure are discarded, so the caller gets an empty list while
            ' the column list and dates keep whatever they held at that point.
            compareStockList = New List(Of CompareStock_Report_Data)

            Return compareStockList
        End Try

    End Function
    ''' <summary>
    ''' Adds one movement amount to the sale total when its group is the compare group, and to the
    ''' waste total when the group is in the waste list. The two checks are separate, so a group
    ''' that is both the compare group and a waste group counts in both totals.
    ''' </summary>
    Private Sub SetSmallAmountForCompareSaleAndWaste(ByVal movementDocTypeGroupID As Integer _
                                                 , ByVal movementSmallAmount As Decimal _
                                                 , ByVal docTypeGroupForCompare As Integer _
                                                 , ByVal docTypeGroupForWaste() As Integer _
                                                 , ByRef amountForCompare As Decimal _
                                                 , ByRef amountForWaste As Decimal _
                                                 )
        Dim intLoop As Integer

        If docTypeGroupForCompare = movementDocTypeGroupID Then
            amountForCompare = amountForCompare + movementSmallAmount
        End If

        ' Exit For stops at the first match, so a group listed twice in docTypeGroupForWaste is
        ' still added only once.
        For intLoop = 0 To docTypeGroupForWaste.Length - 1
            If docTypeGroupForWaste(intLoop) = movementDocTypeGroupID Then
                amountForWaste = amountForWaste + movementSmallAmount
                Exit For
            End If
        Next
    End Sub
End Module
