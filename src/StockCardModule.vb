' Builds the DataTables behind back-office stock card reports: a column layout, per-material
' amount grids, an in/out ledger, one material's card, minimum-stock lists, stock-count grids and
' unit breakdowns. Detail methods have StockcardSQL build a temporary table keyed by reportID,
' read opening, movement, sale and unit rows from it, drop it, and then walk the opening rows
' material by material. Movement and sale rows are consumed by forward-only cursors, so each table
' must come grouped per material in the same MaterialOrdering order. Grid methods need the layout
' table first, because their columns come from its ColumnName values and row positions.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' All members are Shared and the class keeps no variable fields. The shared state it touches is
''' GlobalVariable: the ledger and the one-material card set DocYearSettingType there before they
''' format document numbers.
''' </summary>
Public Class StockCardModule
    ''' <summary>
    ''' Chooses the comparison that StockcardSQL.ListMinimumStockMaterial applies against the
    ''' minimum stock. ReturnListOfMinimumStockDetail maps includeEqualMinimumStock True to
    ''' LessOrEqualMinimumStockAmount and False to LessThanMinimumStockAmount.
    ''' MinimumStockViewDetail passes LessThanMinimumStockAmount.
    ''' </summary>
    Enum ReturnLessThanMinimumStockType
        LessThanMinimumStockAmount = 0
        LessOrEqualMinimumStockAmount = 1
        LessThanZeroAmount = 2
        LessOrEqualZeroAmount = 3
    End Enum
    ''' <summary>
    ''' Selects which material list the stock-count methods ask StockcardSQL for. DailyStock,
    ''' WeeklyStock and MonthlyStock map to the matching LISTMATERIAL_ value, and StockCount, like
    ''' any other value, falls to LISTMATERIAL_STOCKCOUNTTABLE. OtherStockCountViewDetail uses
    ''' StockCount and passes a caller-supplied stockCountTypeID; the other callers pass 0.
    ''' </summary>
    Private Enum StockCountType
        DailyStock = 0
        WeeklyStock = 1
        MonthlyStock = 2
        StockCount = 3
    End Enum
    ''' <summary>
    ''' Stored in the ColumnType field of each layout row.
    ''' SetColumnPositionInStockCardColumnDataTable switches on it to find where each kind of amount
    ''' is written, and the each-day view selects layout rows by it. These values therefore decide
    ''' which amount goes into each column.
    ''' </summary>
    Public Const COLUMNTYPE_STOCKMOVEMENT As Integer = 1
    Public Const COLUMNTYPE_SALEMOVEMENT As Integer = 2
    Public Const COLUMNTYPE_INITAMOUNT As Integer = 3
    Public Const COLUMNTYPE_ENDINGAMOUNT As Integer = 4
    Public Const COLUMNTYPE_SUMMARYAMOUNT As Integer = 5
    Public Const COLUMNTYPE_ACTUALUSE As Integer = 6
    ''' <summary>
    ''' -99 doubles as the DocumentTypeGroupID of the "Not In Mapping" layout row. The detail
    ''' methods look for movement rows with DocumentTypeGroupID -99 to fill that column.
    ''' </summary>
    Public Const COLUMNTYPE_UNKNOWNMAPPING As Integer = -99

    ''' <summary>
    ''' Values for the LineType column of the in/out ledger and of one material's card. Group and
    ''' dept header lines both use LINETYPE_MATERIALGROUPDEPT.
    ''' </summary>
    Public Const LINETYPE_INITAMOUNT As Integer = 1
    Public Const LINETYPE_MOVEMENTAMOUNT As Integer = 2
    Public Const LINETYPE_SUMMARYAMOUNT As Integer = 3
    Public Const LINETYPE_BLANKLINE As Integer = 4
    Public Const LINETYPE_MATERIALGROUPDEPT As Integer = 5
    ''' <summary>
    ''' LINETYPE_MATERIALNAME marks the ledger line that carries a material's identity and large
    ''' unit name ahead of its opening line. Summary and blank lines carry -1 ids and empty identity
    ''' texts.
    ''' </summary>
    Public Const LINETYPE_MATERIALNAME As Integer = 6

    ''' <summary>
    ''' Schema of the column layout table. Each row describes one report column: its caption fields,
    ''' the group id whose amounts it shows, and its ColumnType. ColumnName becomes a real column
    ''' name in the amount grid, so names within one layout must differ, because
    ''' DataColumnCollection.Add rejects duplicates.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardColumn() As DataTable
        Dim dtStockcardColumn As New DataTable
        dtStockcardColumn.Columns.Add("DocumentTypeGroupID", Type.GetType("System.Int32"))
        dtStockcardColumn.Columns.Add("GroupHeader", Type.GetType("System.String"))
        dtStockcardColumn.Columns.Add("GroupName", Type.GetType("System.String"))
        dtStockcardColumn.Columns.Add("ColumnGroupName", Type.GetType("System.String"))
        dtStockcardColumn.Columns.Add("ColumnName", Type.GetType("System.String"))
        dtStockcardColumn.Columns.Add("Ordering", Type.GetType("System.Int32"))
        dtStockcardColumn.Columns.Add("ColumnType", Type.GetType("System.Int32"))
        Return dtStockcardColumn
    End Function
    ''' <summary>
    ''' Appends one layout row. Rows are only ever appended, so the layout's row order is the order
    ''' of these calls. The summary and stock-count grids place amounts by that row order; the
    ''' Ordering value is stored but this class does not use it for placement.
    ''' </summary>
    Private Shared Sub InsertDataIntoStockCardColumn(ByVal dtInsert As DataTable, ByVal docTypeGroup As Integer, ByVal groupHeader As String, ByVal groupName As String, ByVal columnGroupName As String, ByVal columnName As String, ByVal ordering As Integer, ByVal columnType As Integer)
        Dim rInsert As DataRow
        rInsert = dtInsert.NewRow
        rInsert.Item("DocumentTypeGroupID") = docTypeGroup
        rInsert.Item("GroupHeader") = groupHeader
        rInsert.Item("GroupName") = groupName
        rInsert.Item("ColumnGroupName") = columnGroupName
        rInsert.Item("ColumnName") = columnName
        rInsert.Item("Ordering") = ordering
        rInsert.Item("ColumnType") = columnType
        dtInsert.Rows.Add(rInsert)
    End Sub

    ''' <summary>
    ''' Builds the layout for the stock card grid in this order: the opening column, and one
    ''' movement column per document type group (plus a receive-from-shop twin in the Doro form).
    ''' Then come Ending, an optional Summary before the sales, one column per sale group, Summary
    ''' otherwise, ActualUse outside the Doro form, and "Not In Mapping" when unmapped document
    ''' types exist. Captions for the fixed columns come from the first settings row when it is
    ''' present and non-empty, else from GlobalVariable texts.
    ''' </summary>
    Public Shared Function StockCardViewColumn(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection) As DataTable
        ' The stock form setting shapes the layout twice: the Doro form adds the receive-from-shop
        ' twin column and leaves out ActualUse.
        Dim displayStockForm As Integer = StockcardSQL.DisplayStockForm(dbUtil, docConn)
        Dim dtStockcardColumn_Result As DataTable

        ' Only row 0 of dtDocGroupEndingColumn is ever read. With no row, every fixed caption
        ' falls back to its default text and Summary goes after the sale columns.
        Dim dtDocGroup As DataTable = StockcardSQL.ListDocumentTypeGroup(dbUtil, docConn, False)
        Dim dtSaleDocGroup As DataTable = StockcardSQL.ListSaleDocumentTypeGroup(dbUtil, docConn)
        Dim dtDocGroupEndingColumn As DataTable = StockcardSQL.GetDocumentTypeGroupEndingColumn(dbUtil, docConn)
        Dim i As Integer
        Dim groupHeader As String
        Dim groupName As String
        Dim columnName As String
        Dim shopMappingDocTypeGrouping As Integer

        ' Outside the Doro form the id is 0. It is only compared inside a Doro-form branch, so it
        ' has no effect there.
        If displayStockForm = STOCKCARDFORM_DOROFORM Then
            shopMappingDocTypeGrouping = StockcardSQL.GetTransferDocumentTypeGroupIDForDoroForm(dbUtil, docConn)
        Else
            shopMappingDocTypeGrouping = 0
        End If

        dtStockcardColumn_Result = CreateDataTableForStockCardColumn()

        'Create Initial Amount Column Data.
        columnName = ""
        ' Each fixed caption is resolved the same way: a non-null value from the settings row
        ' wins. An empty result, whether from a missing row, DBNull or an empty string, takes the
        ' GlobalVariable default.
        If dtDocGroupEndingColumn.Rows.Count <> 0 Then
            If Not IsDBNull(dtDocGroupEndingColumn.Rows(0).Item("BeginingColumnName")) Then
                columnName = dtDocGroupEndingColumn.Rows(0).Item("BeginingColumnName")
            End If
        End If
        If columnName = "" Then
            columnName = GlobalVariable.strText_StockCard_InitialAmount
        End If
        ' The opening column has group id 0, Ordering 0 and the fixed ColumnName "Begin", while
        ' its three caption fields carry the resolved text.
        ' SetColumnPositionInStockCardColumnDataTable treats the row after it as the first
        ' movement column, so the movement columns must follow it directly.
        Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                           0, _
                                           columnName, _
                                           columnName, _
                                           columnName, _
                                           "Begin", _
                                           0, _
                                           COLUMNTYPE_INITAMOUNT)
        'End of Create Initial Amount Column Data.

        'Create StockPosting Movement Column Data.
        For i = 0 To dtDocGroup.Rows.Count - 1
            ' A DBNull header or name becomes an empty caption rather than failing the String
            ' assignment.
            If Not IsDBNull(dtDocGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = dtDocGroup.Rows(i).Item("GroupHeader")
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtDocGroup.Rows(i).Item("GroupName")) Then
                groupName = dtDocGroup.Rows(i).Item("GroupName")
            Else
                groupName = ""
            End If
            ' Movement columns are named "StockColumn" plus the group id, so group 7 gives
            ' "StockColumn7", which keeps names unique per group. ColumnGroupName is filled with
            ' the header, not the name.
            columnName = "StockColumn" & dtDocGroup.Rows(i).Item("DocumentTypeGroupID")
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               dtDocGroup.Rows(i).Item("DocumentTypeGroupID"), _
                                               groupHeader, _
                                               groupName, _
                                               groupHeader, _
                                               columnName, _
                                               dtDocGroup.Rows(i).Item("Ordering"), _
                                               COLUMNTYPE_STOCKMOVEMENT)

            ' In the Doro form, the group returned as the shop-transfer group gets a second
            ' movement column right after its own. StockcardViewDetail fills movement columns by
            ' position, so placing the twin here keeps it inside the movement run.
            If displayStockForm = STOCKCARDFORM_DOROFORM Then
                If dtDocGroup.Rows(i).Item("DocumentTypeGroupID") = shopMappingDocTypeGrouping Then
                    'Receive Stock From Shop
                    groupHeader = "รับเข้าจากสาขา"
                    groupName = "รับเข้าจากสาขา"
                    ' The twin is keyed by the negated group id, so group 12 gives id -12 and the
                    ' name "StockColumn-12". It shares the source group's Ordering.
                    columnName = "StockColumn" & (shopMappingDocTypeGrouping * -1)
                    Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                                       (shopMappingDocTypeGrouping * -1), _
                                                       groupHeader, _
                                                       groupName, _
                                                       groupHeader, _
                                                       columnName, _
                                                       dtDocGroup.Rows(i).Item("Ordering"), _
                                                       COLUMNTYPE_STOCKMOVEMENT)
                End If
            End If
        Next
        'End of Create StockPosting Movement Column Data.

        'Create Ending Column Data.
        columnName = ""
        ' Ending's caption comes from LeftMovementColumnSummaryColumnName.
        If dtDocGroupEndingColumn.Rows.Count <> 0 Then
            If Not IsDBNull(dtDocGroupEndingColumn.Rows(0).Item("LeftMovementColumnSummaryColumnName")) Then
                columnName = dtDocGroupEndingColumn.Rows(0).Item("LeftMovementColumnSummaryColumnName")
            End If
        End If
        If columnName = "" Then
            columnName = GlobalVariable.strText_StockCard_EndingAmount
        End If
        ' Ending is added unconditionally. The grid builders write Ending without checking its
        ' position for -1, so every layout built here must contain it.
        Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                           0, _
                                           columnName, _
                                           columnName, _
                                           columnName, _
                                           "Ending", _
                                           0, _
                                           COLUMNTYPE_ENDINGAMOUNT)
        'End of Create Ending Column Data.

        'Create Summary Column Data.
        If dtDocGroupEndingColumn.Rows.Count <> 0 Then
            ' A flag of 1 puts Summary between Ending and the sale columns. The later block adds
            ' Summary after the sales when the flag is 0 or no settings row exists, so a flag
            ' holding any other value leaves Summary out.
            If dtDocGroupEndingColumn.Rows(0).Item("IsAllSummaryColumnDisplayBeforeVariance") = 1 Then
                columnName = ""
                If dtDocGroupEndingColumn.Rows.Count <> 0 Then
                    If Not IsDBNull(dtDocGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")) Then
                        columnName = dtDocGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")
                    End If
                End If
                If columnName = "" Then
                    columnName = GlobalVariable.strText_StockCard_AmountLeft
                End If
                Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                                   0, _
                                                   columnName, _
                                                   columnName, _
                                                   columnName, _
                                                   "Summary", _
                                                   0, _
                                                   COLUMNTYPE_SUMMARYAMOUNT)
            End If
        End If
        'End of Create Summary Column Data.

        'Create Sale Column Data.
        For i = 0 To dtSaleDocGroup.Rows.Count - 1
            ' Sale groups follow the same null handling and "StockColumn" naming as the movement
            ' groups.
            If Not IsDBNull(dtSaleDocGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = dtSaleDocGroup.Rows(i).Item("GroupHeader")
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtSaleDocGroup.Rows(i).Item("GroupName")) Then
                groupName = dtSaleDocGroup.Rows(i).Item("GroupName")
            Else
                groupName = ""
            End If
            columnName = "StockColumn" & dtSaleDocGroup.Rows(i).Item("DocumentTypeGroupID")
            ' The sale columns are added as one contiguous run. The grid builders fill them as the
            ' first sale column's index plus a counter, so nothing may be inserted between them.
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               dtSaleDocGroup.Rows(i).Item("DocumentTypeGroupID"), _
                                               groupHeader, _
                                               groupName, _
                                               groupHeader, _
                                               columnName, _
                                               dtSaleDocGroup.Rows(i).Item("Ordering"), _
                                               COLUMNTYPE_SALEMOVEMENT)
        Next
        'End of Create Sale Column Data.

        If dtDocGroupEndingColumn.Rows.Count = 0 Then
            ' i is reused here as a flag: 1 adds Summary after the sale columns, and 0 means
            ' Summary was already placed before them.
            i = 1 'Create Summary Column
        Else
            If dtDocGroupEndingColumn.Rows(0).Item("IsAllSummaryColumnDisplayBeforeVariance") = 0 Then
                i = 1 'Create Summary Column
            Else
                i = 0 'Not Create AmountLeft Column
            End If
        End If

        If i = 1 Then
            'Create Summary Column Data.
            columnName = ""
            If dtDocGroupEndingColumn.Rows.Count <> 0 Then
                If Not IsDBNull(dtDocGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")) Then
                    columnName = dtDocGroupEndingColumn.Rows(0).Item("AllSummaryColumnName")
                End If
            End If
            If columnName = "" Then
                columnName = GlobalVariable.strText_StockCard_AmountLeft
            End If
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               0, _
                                               columnName, _
                                               columnName, _
                                               columnName, _
                                               "Summary", _
                                               0, _
                                               COLUMNTYPE_SUMMARYAMOUNT)
            'End of Create Summary Column Data.
        End If

        ' ActualUse is left out of the Doro form. The grid builders check its position for -1
        ' before writing it.
        If displayStockForm <> STOCKCARDFORM_DOROFORM Then
            columnName = ""
            If dtDocGroupEndingColumn.Rows.Count <> 0 Then
                If Not IsDBNull(dtDocGroupEndingColumn.Rows(0).Item("ActualUseColumnName")) Then
                    columnName = dtDocGroupEndingColumn.Rows(0).Item("ActualUseColumnName")
                End If
            End If
            If columnName = "" Then
                columnName = GlobalVariable.strText_StockCard_ActualUse
            End If
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               0, _
                                               columnName, _
                                               columnName, _
                                               columnName, _
                                               "ActualUse", _
                                               0, _
                                               COLUMNTYPE_ACTUALUSE)
        End If

        ' When some document types belong to no group, a last column is added with ColumnType and
        ' DocumentTypeGroupID both set to -99. Its name "Not In Mapping" contains spaces, which
        ' DataTable column names allow.
        If StockcardSQL.HasDocumentTypeNotInDocumentTypeGroupValue(dbUtil, docConn) = True Then
            groupHeader = "Not In Mapping"
            groupName = "Not In Mapping"
            columnName = "Not In Mapping"
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               COLUMNTYPE_UNKNOWNMAPPING, _
                                               groupHeader, _
                                               groupName, _
                                               groupHeader, _
                                               columnName, _
                                               0, _
                                               COLUMNTYPE_UNKNOWNMAPPING)
        End If
        ' Example: with movement groups 1 and 2, sale group 9, flag 0, the default form and no
        ' unmapped types, the layout is Begin, StockColumn1, StockColumn2, Ending, StockColumn9,
        ' Summary, ActualUse.
        Return dtStockcardColumn_Result
    End Function
    ''' <summary>
    ''' Creates the amount grid: fixed identity columns, then date columns for the each-day view,
    ''' then either the stock-count unit columns or the UnitName and AmountInLargeUnit texts. Last
    ''' comes one column per layout row, named by its ColumnName and in layout order. Display grids
    ''' store text (String) and stock-count grids store raw numbers (Double).
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardMaterialAmount(ByVal dtStockCardColumn As DataTable, ByVal forStockCount As Boolean, ByVal forDisplayEachDate As Boolean) As DataTable
        Dim dtStockData As New DataTable
        dtStockData.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtStockData.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtStockData.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtStockData.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        ' MaterialID is a String here, unlike the Int32 id columns around it.
        dtStockData.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtStockData.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtStockData.Columns.Add("MaterialName", Type.GetType("System.String"))
        If forDisplayEachDate = True Then
            dtStockData.Columns.Add("DocumentYear", Type.GetType("System.Int32"))
            dtStockData.Columns.Add("DocumentMonth", Type.GetType("System.Int32"))
            dtStockData.Columns.Add("DocumentDay", Type.GetType("System.Int32"))
        End If
        ' The stock-count grid keeps both unit ids and both ratios, so
        ' ConvertMaterialAmountInStockCountDataRowToStockCountUnit can later turn a row's
        ' small-unit amount into the counting unit.
        If forStockCount = True Then
            dtStockData.Columns.Add("AlreadyProcess", Type.GetType("System.Int32"))
            dtStockData.Columns.Add("StockCountUnitName", Type.GetType("System.String"))
            dtStockData.Columns.Add("UnitSmallID", Type.GetType("System.Int32"))
            dtStockData.Columns.Add("UnitLargeID", Type.GetType("System.Int32"))
            dtStockData.Columns.Add("UnitLargeRatio", Type.GetType("System.Double"))
            dtStockData.Columns.Add("UnitSmallRatio", Type.GetType("System.Double"))
        Else
            dtStockData.Columns.Add("UnitName", Type.GetType("System.String"))
            dtStockData.Columns.Add("AmountInLargeUnit", Type.GetType("System.String"))
        End If
        Dim i As Integer
        For i = 0 To dtStockCardColumn.Rows.Count - 1
            If forStockCount = False Then
                dtStockData.Columns.Add(dtStockCardColumn.Rows(i).Item("ColumnName"), Type.GetType("System.String"))
            Else
                dtStockData.Columns.Add(dtStockCardColumn.Rows(i).Item("ColumnName"), Type.GetType("System.Double"))
            End If
        Next
        Return dtStockData
    End Function
    ''' <summary>
    ''' Back-office entry for the stock card grid. It builds the date range, the layout and the
    ''' grid, and hands both tables back ByRef. It returns False with the exception text when a step
    ''' throws, for example on a day that does not exist in its month. On success resultText is left
    ''' as the caller passed it.
    ''' </summary>
    Public Shared Function CreateStockCardForBackOffice(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                        ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                        ByVal groupOfInvID As String, _
                                                        ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                        ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                        ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                                        ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                        ByVal reportID As String, ByVal numberDecimalInFormat As Integer, _
                                                        ByRef dtStockcardcolumn As DataTable, ByRef dtStockcardData As DataTable, _
                                                        ByRef resultText As String) As Boolean
        Dim dateFrom As Date
        Dim dateTo As Date
        Dim viewMaterialFromMonthlyStock As Boolean

        ' This lookup runs before the Try, so its exceptions reach the caller instead of
        ' resultText.
        viewMaterialFromMonthlyStock = StockcardSQL.IsListMaterialFromMonthlyStockMaterial(dbUtil, docConn, groupOfInvID)

        Try
            dateFrom = New Date(yearFrom, monthFrom, dayFrom)
            dateTo = New Date(yearTo, monthTo, dayTo)

            ' The layout must be built before the grid, because the grid's columns and write
            ' positions come from it.
            dtStockcardcolumn = StockCardViewColumn(dbUtil, docConn)
            dtStockcardData = StockcardViewDetail(dbUtil, docConn, dtStockcardcolumn, viewMaterialFromMonthlyStock, _
                                                  viewOnlyMaterialHasMovement, _
                                                  groupOfInvID, dateFrom, dateTo, materialGroupID, materialDeptID, materialCode, _
                                                  orderingType, orderGroup, orderDept, orderMaterial, reportID, numberDecimalInFormat)
        Catch ex As Exception
            ' StockcardViewDetail catches its own errors and returns an empty table, so those
            ' errors never arrive here. This Catch sees date and layout failures.
            resultText = ex.ToString
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the index of each fixed column type in the column table. -1 means the type is absent,
    ''' and callers skip writing it. For a type that appears more than once, the last index wins,
    ''' except for the sale columns, where the first is kept and the others follow it.
    ''' Movement columns are not recorded at all; they are found as the columns that follow the
    ''' opening column.
    ''' </summary>
    Private Shared Sub SetColumnPositionInStockCardColumnDataTable(ByVal dtColumn As DataTable, _
                                                                   ByRef colInitAmount As Integer, _
                                                                   ByRef colStartMovementAmount As Integer, _
                                                                   ByRef colEndingAmount As Integer, _
                                                                   ByRef colSaleAmount As Integer, _
                                                                   ByRef colSummaryAmount As Integer, _
                                                                   ByRef colActualUse As Integer, _
                                                                   ByRef colUnknownMapping As Integer)
        Dim i As Integer

        ' All positions start at -1, so any type missing from the layout reads as absent.
        ' colStartMovementAmount also stays -1 when there is no opening column.
        colInitAmount = -1
        colEndingAmount = -1
        colStartMovementAmount = -1
        colSaleAmount = -1
        colSummaryAmount = -1
        colActualUse = -1
        colUnknownMapping = -1

        ' Worked example: the layout Begin, StockColumn1, StockColumn2, Ending, StockColumn9
        ' (sale), Summary, ActualUse yields colInitAmount 0, colStartMovementAmount 1 and
        ' colEndingAmount 3. It also yields colSaleAmount 4, colSummaryAmount 5, colActualUse 6
        ' and colUnknownMapping -1.
        For i = 0 To dtColumn.Rows.Count - 1
            Select Case dtColumn.Rows(i).Item("ColumnType")
                Case COLUMNTYPE_STOCKMOVEMENT
                    'Do Nothing
                Case COLUMNTYPE_INITAMOUNT
                    colInitAmount = i
                    colStartMovementAmount = i + 1
                Case COLUMNTYPE_ENDINGAMOUNT
                    colEndingAmount = i
                Case COLUMNTYPE_SALEMOVEMENT
                    If colSaleAmount = -1 Then colSaleAmount = i
                Case COLUMNTYPE_SUMMARYAMOUNT
                    colSummaryAmount = i
                Case COLUMNTYPE_ACTUALUSE
                    colActualUse = i
                Case COLUMNTYPE_UNKNOWNMAPPING
                    colUnknownMapping = i
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Defaults the grouping type to VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB.
    ''' </summary>
    Public Shared Function StockcardViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal isListMaterialFromMonthlyStock As Boolean, _
                                               ByVal viewOnlyMaterialHasMovement As Boolean, _
                                               ByVal groupOfInvID As String, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String, ByVal numberDecimalInFormat As Integer) As DataTable
        Return StockcardViewDetail(dbUtil, docConn, dtStockcardColumn, VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, isListMaterialFromMonthlyStock, _
                                   viewOnlyMaterialHasMovement, _
                                   groupOfInvID, dateFrom, dateTo, materialGroupID, materialDeptID, materialCode, _
                                   orderingType, orderGroup, orderDept, orderMaterial, reportID, numberDecimalInFormat)
    End Function
    ''' <summary>
    ''' Drops the error text. Failures come back only as an empty DataTable with no columns, so
    ''' callers of this overload can detect them only by the missing columns.
    ''' </summary>
    Public Shared Function StockcardViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal stockCardGroupingType As Integer, _
                                               ByVal isListMaterialFromMonthlyStock As Boolean, _
                                               ByVal viewOnlyMaterialHasMovement As Boolean, _
                                               ByVal groupOfInvID As String, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String, ByVal numberDecimalInFormat As Integer) As DataTable
        Dim resultText As String = ""
        Return StockcardViewDetail(dbUtil, docConn, dtStockcardColumn, stockCardGroupingType, isListMaterialFromMonthlyStock, _
                                    viewOnlyMaterialHasMovement, _
                                   groupOfInvID, dateFrom, dateTo, materialGroupID, materialDeptID, materialCode, _
                                   orderingType, orderGroup, orderDept, orderMaterial, reportID, numberDecimalInFormat, _
                                   resultText)

    End Function

    ''' <summary>
    ''' Fills the stock card grid, one row per material, as formatted text in the display unit. Each
    ''' row holds the opening, each movement group, Ending (opening plus movements), each sale
    ''' group, Summary (Ending plus sales), ActualUse and the unmapped amount. With orderingType 0,
    ''' group and dept header rows are inserted whenever the group or dept id changes. On any
    ''' exception it logs stepText and the exception through StockcardSQL.InsertErrorDetail, puts
    ''' the same text in resultText and returns an empty DataTable.
    ''' </summary>
    Public Shared Function StockcardViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal stockCardGroupingType As Integer, _
                                               ByVal isListMaterialFromMonthlyStock As Boolean, _
                                               ByVal viewOnlyMaterialHasMovement As Boolean, _
                                               ByVal groupOfInvID As String, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String, ByVal numberDecimalInFormat As Integer, _
                                               ByRef resultText As String) As DataTable
        Dim colInitAmount As Integer
        Dim colStartMovementAmount As Integer
        Dim colEndingAmount As Integer
        Dim colSaleAmount As Integer
        Dim colSummaryAmount As Integer
        Dim colActualUse As Integer
        Dim colUnknownMapping As Integer

        Dim i As Integer
        Dim j As Integer
        Dim movementRow As Integer
        Dim saleRow As Integer

        Dim actualUseAmount As Decimal
        Dim initAmount As Decimal
        Dim amountLeft As Decimal
        Dim unitRatio As Decimal
        Dim movementAmount As Decimal
        Dim displayStockForm As Integer
        Dim groupIndex As Integer
        Dim currentGroupID As Integer
        Dim currentDeptID As Integer
        Dim materialID As Integer
        Dim displayFormat As String

        Dim dtInitData As DataTable
        Dim dtMovement As DataTable
        Dim dtSale As DataTable
        Dim dtMaterialUnit As DataTable
        Dim dtResult As DataTable
        Dim rowMaterialGroupName As DataRow
        Dim rowMaterialDeptName As DataRow
        Dim rowInsert As DataRow
        Dim rowForUnknownMapping() As DataRow

        Dim selectStatement As String
        Dim tmpNumberText As String
        Dim unitPosition As Integer
        ' stepText is updated before each stage, so the logged error names the stage and, inside
        ' the loop, the material being processed.
        Dim stepText As String = "Start Function"

        Try
            displayStockForm = StockcardSQL.DisplayStockForm(dbUtil, docConn)
            Dim viewStockType As Integer
            If isListMaterialFromMonthlyStock = True Then
                viewStockType = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK
            Else
                viewStockType = GlobalVariable.LISTMATERIAL_ALL
            End If
            stepText = "Create Temp Table : "
            ' The temporary table is keyed by reportID. Every read below passes the same id and
            ' must run before the drop.
            Call StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, docConn, _
                                               stockCardGroupingType, displayStockForm, _
                                                              viewStockType, 0, _
                                                   ViewStockCardType.Summary, groupOfInvID, dateFrom, dateTo, _
                                                   materialGroupID, materialDeptID, materialCode, _
                                                   0, 0, 1, _
                                                   reportID, viewOnlyMaterialHasMovement, _
                                                   orderingType, orderGroup, orderDept, orderMaterial, _
                                                   "", False)

            stepText = "Get Data To Data Table : "
            ' The opening, movement, sale and unit rows all come from that temporary table. The
            ' loop below assumes they share one MaterialOrdering order.
            dtInitData = StockcardSQL.StockcardInitAmount(dbUtil, docConn, reportID, viewOnlyMaterialHasMovement)
            dtMovement = StockcardSQL.StockcardMovementAmountDetail(dbUtil, docConn, ViewStockCardType.Summary, reportID, viewOnlyMaterialHasMovement)
            dtSale = StockcardSQL.StockcardSaleAmountDetail(dbUtil, docConn, ViewStockCardType.Summary, reportID, viewOnlyMaterialHasMovement)
            dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)
            ' The temporary table is dropped as soon as the four tables are in memory; the loop
            ' works from these in-memory copies.
            StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

            'Set Data Format Display Text
            stepText = "Insert Data To DataTable"
            ' A configured quantity format wins. Otherwise one is built with one "#" per requested
            ' decimal, so numberDecimalInFormat 2 gives "#,##0.##".
            displayFormat = StockcardSQL.GetMaterialQtyFormat(dbUtil, docConn)
            If displayFormat = "" Then
                displayFormat = "#,##0."
                For i = 0 To numberDecimalInFormat - 1
                    displayFormat = displayFormat & "#"
                Next
            End If

            ' movementRow and saleRow are forward-only cursors into dtMovement and dtSale. Each
            ' material's walk starts where the previous material's walk stopped, so each table is
            ' scanned about once overall.
            movementRow = 0
            saleRow = 0
            ' Display grid: the layout columns are String and new rows start them as "", so
            ' unfilled cells stay blank.
            dtResult = CreateDataTableForStockCardMaterialAmount(dtStockcardColumn, False, False)

            'document type column position.
            Call SetColumnPositionInStockCardColumnDataTable(dtStockcardColumn, colInitAmount, colStartMovementAmount, colEndingAmount, colSaleAmount, colSummaryAmount, colActualUse, colUnknownMapping)

            ' dtInitData may hold several rows for one material. The While skips rows whose
            ' MaterialID equals the one just handled, so only the first row of each material
            ' produces output. Exit For ends the whole walk when the skipping passes the last row.
            For i = 0 To dtInitData.Rows.Count - 1 'List All Material
                stepText = "Gent Material Init (Index = " & i & ") "
                While materialID = dtInitData.Rows(i).Item("MaterialID")
                    i = i + 1
                    If i >= dtInitData.Rows.Count Then
                        Exit For
                    End If
                End While
                stepText = "Get New Material : MaterialID = " & dtInitData.Rows(i).Item("MaterialID")
                '-----------------------------------------------------------------
                '--------------------1 Row = 1 Material----------------------------
                '-----------------------------------------------------------------

                materialID = dtInitData.Rows(i).Item("MaterialID")
                ' Header rows are produced only for orderingType 0. currentGroupID and
                ' currentDeptID start at 0 and hold the last ids emitted, so a header appears at
                ' each change of id in the sorted opening rows.
                If orderingType = 0 Then
                    If currentGroupID <> dtInitData.Rows(i).Item("MaterialGroupID") Then
                        stepText = "Get New Material Group : GroupName = " & dtInitData.Rows(i).Item("MaterialGroupName")
                        ' A group header row has the group fields, -1 for the dept and material
                        ' ids, and empty texts everywhere else.
                        rowMaterialGroupName = DataRowForMaterialDataIntoStockcardDataTable(dtInitData.Rows(i).Item("MaterialGroupID"), dtInitData.Rows(i).Item("MaterialGroupCode"), dtInitData.Rows(i).Item("MaterialGroupName"), -1, "", "", -1, "", "", dtStockcardColumn, dtResult, False, False, 0, 0, 0)
                        dtResult.Rows.Add(rowMaterialGroupName)

                        currentGroupID = dtInitData.Rows(i).Item("MaterialGroupID")
                    End If
                    If currentDeptID <> dtInitData.Rows(i).Item("MaterialDeptID") Then
                        stepText = "Get New Material Dept : DeptName = " & dtInitData.Rows(i).Item("MaterialDeptName")
                        ' A dept header row repeats the group fields, fills the dept fields and
                        ' keeps -1 as the material id.
                        rowMaterialDeptName = DataRowForMaterialDataIntoStockcardDataTable(dtInitData.Rows(i).Item("MaterialGroupID"), dtInitData.Rows(i).Item("MaterialGroupCode"), dtInitData.Rows(i).Item("MaterialGroupName"), dtInitData.Rows(i).Item("MaterialDeptID"), dtInitData.Rows(i).Item("MaterialDeptCode"), dtInitData.Rows(i).Item("MaterialDeptName"), -1, "", "", dtStockcardColumn, dtResult, False, False, 0, 0, 0)
                        dtResult.Rows.Add(rowMaterialDeptName)

                        currentDeptID = dtInitData.Rows(i).Item("MaterialDeptID")
                    End If
                End If

                ' The first unit row for the material gives the divisor. With no unit row,
                ' unitRatio stays 1 and amounts show in the small unit. unitPosition also decides
                ' which unit name is shown.
                unitPosition = -1
                unitRatio = 1
                For j = 0 To dtMaterialUnit.Rows.Count - 1
                    If materialID = dtMaterialUnit.Rows(j).Item("MaterialID") Then
                        unitPosition = j
                        unitRatio = dtMaterialUnit.Rows(j).Item("UnitSmallRatio")
                        Exit For
                    End If
                Next
                stepText = "Insert Material Detail Into StockCard : " & dtInitData.Rows(i).Item("MaterialName")
                ' The row is built with empty layout cells; only the columns written below get
                ' values.
                rowInsert = DataRowForMaterialDataIntoStockcardDataTable( _
                                        dtInitData.Rows(i).Item("MaterialGroupID"), _
                                        dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                        dtInitData.Rows(i).Item("MaterialGroupName"), _
                                        dtInitData.Rows(i).Item("MaterialDeptID"), _
                                        dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                        dtInitData.Rows(i).Item("MaterialDeptName"), _
                                        dtInitData.Rows(i).Item("MaterialID"), _
                                        dtInitData.Rows(i).Item("MaterialCode"), _
                                        dtInitData.Rows(i).Item("MaterialName"), _
                                        dtStockcardColumn, dtResult, False, False, 0, 0, 0)

                ' A DBNull opening counts as 0.
                If Not IsDBNull(dtInitData.Rows(i).Item("InitAmount")) Then
                    initAmount = dtInitData.Rows(i).Item("InitAmount")
                Else
                    initAmount = 0
                End If
                '======================================================================================
                tmpNumberText = Format(initAmount / unitRatio, displayFormat)
                If colInitAmount <> -1 Then
                    rowInsert.Item(dtStockcardColumn.Rows(colInitAmount).Item("ColumnName")) = tmpNumberText
                End If
                '======================================================================================

                'Insert Movement Amount and Sale Amount
                groupIndex = 0
                amountLeft = 0
                actualUseAmount = 0
                stepText = "Insert Material Movement Into StockCard : " & dtInitData.Rows(i).Item("MaterialName")
                ' Walks this material's movement rows from the cursor. The n-th row of the
                ' material goes to the n-th column after the opening. Amounts land in the right
                ' columns only when the movement table holds one row per movement group per
                ' material, in layout order.
                For j = movementRow To dtMovement.Rows.Count - 1
                    ' Rows of a material that the opening rows leave out (it has no unit ratio) are passed over.
                    If dtMovement.Rows(j).Item("MaterialOrdering") < dtInitData.Rows(i).Item("MaterialOrdering") Then Continue For
                    ' The first row of another material ends the walk. Its index is saved so the
                    ' next material starts there. When the table runs out, the cursor keeps its
                    ' old value.
                    If dtMovement.Rows(j).Item("MaterialID") <> dtInitData.Rows(i).Item("MaterialID") Then
                        movementRow = j
                        Exit For
                    End If

                    ' A DBNull amount counts as 0, both in the cell and in the totals.
                    If Not IsDBNull(dtMovement.Rows(j).Item("MovementAmount")) Then
                        movementAmount = dtMovement.Rows(j).Item("MovementAmount")
                    Else
                        movementAmount = 0
                    End If

                    '======================================================================================
                    tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                    ' For example, with colStartMovementAmount 1, the third movement row of the
                    ' material (groupIndex 2) fills layout row 3.
                    If colStartMovementAmount <> -1 Then
                        rowInsert.Item(dtStockcardColumn.Rows(colStartMovementAmount + groupIndex).Item("ColumnName")) = tmpNumberText
                    End If
                    '======================================================================================
                    amountLeft = amountLeft + movementAmount

                    ' ActualCost > 0 marks a row as counted in actual use. Its signed amount is
                    ' added unchanged, so outgoing movements make actual use negative.
                    If dtMovement.Rows(j).Item("ActualCost") > 0 Then
                        actualUseAmount = actualUseAmount + movementAmount
                    End If

                    groupIndex = groupIndex + 1
                Next

                ' Ending is the opening plus all movement rows, before sales: an opening of 100
                ' with movements of +50 and -30 gives 120. The sale loop keeps adding to
                ' amountLeft, so Summary then includes the sales.
                amountLeft = amountLeft + initAmount

                ' This write has no -1 check; every layout StockCardViewColumn builds contains
                ' Ending.
                rowInsert.Item(dtStockcardColumn.Rows(colEndingAmount).Item("ColumnName")) = Format(amountLeft / unitRatio, displayFormat)

                stepText = "Insert Material Sale Detail Into StockCard : " & dtInitData.Rows(i).Item("MaterialName")
                ' Sales use their own cursor and a fresh groupIndex, so the n-th sale row of the
                ' material fills the n-th sale column.
                groupIndex = 0
                For j = saleRow To dtSale.Rows.Count - 1
                    If dtSale.Rows(j).Item("MaterialOrdering") < dtInitData.Rows(i).Item("MaterialOrdering") Then Continue For
                    If dtSale.Rows(j).Item("MaterialID") <> dtInitData.Rows(i).Item("MaterialID") Then
                        saleRow = j
                        Exit For
                    End If

                    If Not IsDBNull(dtSale.Rows(j).Item("MovementAmount")) Then
                        movementAmount = dtSale.Rows(j).Item("MovementAmount")
                    Else
                        movementAmount = 0
                    End If

                    '======================================================================================
                    tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                    If colSaleAmount <> -1 Then
                        ' Sale amounts go to colSaleAmount + groupIndex. colSaleAmount holds the
                        ' index of the first sale column, and the sale groups follow it.
                        rowInsert.Item(dtStockcardColumn.Rows(colSaleAmount + groupIndex).Item("ColumnName")) = tmpNumberText
                    End If
                    '======================================================================================

                    amountLeft = amountLeft + movementAmount

                    If dtSale.Rows(j).Item("ActualCost") > 0 Then
                        actualUseAmount = actualUseAmount + movementAmount
                    End If

                    groupIndex = groupIndex + 1
                Next

                If colSummaryAmount <> -1 Then
                    rowInsert.Item(dtStockcardColumn.Rows(colSummaryAmount).Item("ColumnName")) = Format(amountLeft / unitRatio, displayFormat)
                End If

                ' ActualUse shows the signed sum of the rows with ActualCost > 0. A -30 movement
                ' and a -20 sale in such groups give "-50" at ratio 1.
                If colActualUse <> -1 Then
                    rowInsert.Item(dtStockcardColumn.Rows(colActualUse).Item("ColumnName")) = Format(actualUseAmount / unitRatio, displayFormat)
                End If

                '======================================================================================
                'Amount of document types that are not in any document type group.
                '======================================================================================
                If colUnknownMapping <> -1 Then
                    ' The unmapped amount is found by filtering the whole movement table on group
                    ' -99 and this material, not by the cursor. Only the first match is shown.
                    selectStatement = "DocumentTypeGroupID = " & COLUMNTYPE_UNKNOWNMAPPING & " AND MaterialID = " & dtInitData.Rows(i).Item("MaterialID")
                    rowForUnknownMapping = dtMovement.Select(selectStatement)
                    If rowForUnknownMapping.Length > 0 Then
                        If Not IsDBNull(rowForUnknownMapping(0).Item("MovementAmount")) Then
                            movementAmount = rowForUnknownMapping(0).Item("MovementAmount")
                        Else
                            movementAmount = 0
                        End If
                        tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                        ' The unknown-mapping amount is shown here only: its movement row was
                        ' already walked above, so ending, summary and actual use hold it.
                        rowInsert.Item(dtStockcardColumn.Rows(colUnknownMapping).Item("ColumnName")) = tmpNumberText
                    End If
                End If

                ' The unit name matches the divisor: the large unit name when a unit row exists,
                ' otherwise the small unit name from the opening row.
                If unitPosition = -1 Then
                    rowInsert.Item("UnitName") = dtInitData.Rows(i).Item("UnitSmallName")
                Else
                    rowInsert.Item("UnitName") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
                End If
                ' AmountInLargeUnit is built from amountLeft, the summary amount.
                rowInsert.Item("AmountInLargeUnit") = UtilModule.MaterialAmountInLargeUnit(dtInitData, i, dtInitData.Rows(i).Item("MaterialID"), amountLeft, dtInitData.Rows(i).Item("UnitSmallName"), displayFormat)

                ' The row is added only after all of its cells are set.
                dtResult.Rows.Add(rowInsert)
            Next

            ' resultText is cleared only when the whole walk succeeds.
            resultText = ""
        Catch ex As Exception
            resultText = stepText & vbLf & ex.ToString
            Call StockcardSQL.InsertErrorDetail(dbUtil, docConn, "StockCardViewDetail Error : " & resultText)
            ' Rows built before the failure are discarded. The returned table has no columns, so
            ' callers that bind to ColumnName values find none.
            dtResult = New DataTable
        End Try

        Return dtResult

    End Function

    ''' <summary>
    ''' Produces the stock card per material per day from dateFrom through dateTo. Each day row
    ''' shows that day's movements, sales, Ending and Summary, and opens with the previous day's
    ''' Summary. After the days, a total row per material shows the first opening, the column totals
    ''' and the last day's Ending and Summary. Cells are found with DataTable.Select per layout
    ''' column and day, not by cursors. The inventory names are returned joined by ", ".
    ''' </summary>
    Public Shared Function StockcardViewDetailDisplayEachDayPerMaterial(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal groupOfInvID As String, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String, ByVal numberDecimalInFormat As Integer, _
                                               ByRef groupOfInventoryName As String, _
                                               ByRef resultText As String) As DataTable
        Dim colInitAmount As Integer
        Dim colStartMovementAmount As Integer
        Dim colEndingAmount As Integer
        Dim colSaleAmount As Integer
        Dim colSummaryAmount As Integer
        Dim colActualUse As Integer
        Dim colUnknownMapping As Integer

        Dim i As Integer

        Dim actualUseAmount As Decimal
        Dim initAmount As Decimal
        Dim amountLeft As Decimal
        Dim columnTotal As Decimal
        Dim unitRatio As Decimal
        Dim movementAmount As Decimal
        Dim currentGroupID As Integer
        Dim currentDeptID As Integer
        Dim materialID As Integer
        Dim viewDate As Date
        Dim displayFormat As String
        Dim startBalanceAmount As Decimal
        Dim j As Integer


        Dim dtInitData As DataTable
        Dim dtMovement As DataTable
        Dim dtSale As DataTable
        Dim dtMaterialUnit As DataTable
        Dim dtShop As DataTable
        Dim dtResult As DataTable
        Dim rowMaterialGroupName As DataRow
        Dim rowMaterialDeptName As DataRow
        Dim rowInsert As DataRow
        Dim rMaterialForEachDate As DataRow
        Dim rowsFound() As DataRow
        Dim rowsFoundForUnknownMapping() As DataRow
        Dim tmpDRMovementsFound() As DataRow

        Dim tmpNumberText As String
        Dim unitPosition As Integer

        ' Cleared before the Try, so the ByRef name is defined even when a later step fails.
        groupOfInventoryName = ""

        Dim stepText As String = "Start Function"
        Try
            stepText = "Get Group Of Inventory Name"
            dtShop = StockcardSQL.ListShopData(dbUtil, docConn, groupOfInvID)

            ' Joins the ProductLevelName of each shop row with ", ", then drops the last two
            ' characters: names A and B give "A, B".
            For i = 0 To dtShop.Rows.Count - 1
                groupOfInventoryName = groupOfInventoryName & dtShop.Rows(i).Item("ProductLevelName") & ", "
            Next i

            If groupOfInventoryName <> "" Then
                groupOfInventoryName = Mid(groupOfInventoryName, 1, Len(groupOfInventoryName) - 2)
            End If

            stepText = "Create Temp Table : "
            ' This view always uses the default form and lists every material. It turns off the
            ' has-movement filter by passing False here and to the reads below.
            Call StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, docConn, _
                                                   VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, STOCKCARDFORM_DEFAULT, GlobalVariable.LISTMATERIAL_ALL, 0, _
                                                   ViewStockCardType.SummaryMaterialForEachDate, groupOfInvID, dateFrom, dateTo, _
                                                   materialGroupID, materialDeptID, materialCode, _
                                                   0, 0, 1, _
                                                   reportID, False, _
                                                   orderingType, orderGroup, orderDept, orderMaterial, _
                                                   "", False)

            stepText = "Get Data To Data Table : "
            dtInitData = StockcardSQL.StockcardInitAmount(dbUtil, docConn, reportID, False)
            dtMovement = StockcardSQL.StockcardMovementAmountDetail(dbUtil, docConn, ViewStockCardType.SummaryMaterialForEachDate, reportID, False)
            dtSale = StockcardSQL.StockcardSaleAmountDetail(dbUtil, docConn, ViewStockCardType.SummaryMaterialForEachDate, reportID, False)
            dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)
            StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

            'Set Data Format Display Text
            stepText = "Insert Data To DataTable"
            displayFormat = StockcardSQL.GetMaterialQtyFormat(dbUtil, docConn)
            If displayFormat = "" Then
                displayFormat = "#,##0."
                For i = 0 To numberDecimalInFormat - 1
                    displayFormat = displayFormat & "#"
                Next
            End If

            ' Adds DocumentYear, DocumentMonth and DocumentDay, so each day row records its date.
            dtResult = CreateDataTableForStockCardMaterialAmount(dtStockcardColumn, False, True)

            'document type column position.
            Call SetColumnPositionInStockCardColumnDataTable(dtStockcardColumn, colInitAmount, colStartMovementAmount, colEndingAmount, colSaleAmount, colSummaryAmount, colActualUse, colUnknownMapping)

            ' Uses the same duplicate-skipping walk over the opening rows as the summary grid.
            For i = 0 To dtInitData.Rows.Count - 1 'List All Material
                stepText = "Gent Material Init (Index = " & i & ") "
                While materialID = dtInitData.Rows(i).Item("MaterialID")
                    i = i + 1
                    If i >= dtInitData.Rows.Count Then
                        Exit For
                    End If
                End While
                stepText = "Get New Material : MaterialID = " & dtInitData.Rows(i).Item("MaterialID")
                '-----------------------------------------------------------------
                '--------------------1 Row = 1 Material----------------------------
                '-----------------------------------------------------------------

                materialID = dtInitData.Rows(i).Item("MaterialID")

                ' Header rows work as in the summary grid, except that their layout cells start at
                ' 0.
                If orderingType = 0 Then
                    If currentGroupID <> dtInitData.Rows(i).Item("MaterialGroupID") Then
                        stepText = "Get New Material Group : GroupName = " & dtInitData.Rows(i).Item("MaterialGroupName")
                        rowMaterialGroupName = DataRowForMaterialDataIntoStockcardDataTable(dtInitData.Rows(i).Item("MaterialGroupID"), dtInitData.Rows(i).Item("MaterialGroupCode"), dtInitData.Rows(i).Item("MaterialGroupName"), -1, "", "", -1, "", "", dtStockcardColumn, dtResult, False, True, 0, 0, 0)
                        dtResult.Rows.Add(rowMaterialGroupName)

                        currentGroupID = dtInitData.Rows(i).Item("MaterialGroupID")
                    End If
                    If currentDeptID <> dtInitData.Rows(i).Item("MaterialDeptID") Then
                        stepText = "Get New Material Dept : DeptName = " & dtInitData.Rows(i).Item("MaterialDeptName")
                        rowMaterialDeptName = DataRowForMaterialDataIntoStockcardDataTable(dtInitData.Rows(i).Item("MaterialGroupID"), dtInitData.Rows(i).Item("MaterialGroupCode"), dtInitData.Rows(i).Item("MaterialGroupName"), dtInitData.Rows(i).Item("MaterialDeptID"), dtInitData.Rows(i).Item("MaterialDeptCode"), dtInitData.Rows(i).Item("MaterialDeptName"), -1, "", "", dtStockcardColumn, dtResult, False, True, 0, 0, 0)
                        dtResult.Rows.Add(rowMaterialDeptName)

                        currentDeptID = dtInitData.Rows(i).Item("MaterialDeptID")
                    End If
                End If

                ' Unit lookup works as in the summary grid. unitRatio also converts the total row
                ' at the end.
                unitPosition = -1
                unitRatio = 1
                For j = 0 To dtMaterialUnit.Rows.Count - 1
                    If materialID = dtMaterialUnit.Rows(j).Item("MaterialID") Then
                        unitPosition = j
                        unitRatio = dtMaterialUnit.Rows(j).Item("UnitSmallRatio")
                        Exit For
                    End If
                Next

                ' viewDate restarts at dateFrom for every material.
                viewDate = dateFrom 'Loop Insert All Date.
                ' The total row is created before the day loop, so the days can accumulate raw
                ' small-unit amounts into it. It gets 99, 0 and 99 in its date columns and is
                ' added to the table only after the material's day rows.
                rMaterialForEachDate = DataRowForMaterialDataIntoStockcardDataTable( _
                                    dtInitData.Rows(i).Item("MaterialGroupID"), _
                                    dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                    dtInitData.Rows(i).Item("MaterialGroupName"), _
                                    dtInitData.Rows(i).Item("MaterialDeptID"), _
                                    dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                    dtInitData.Rows(i).Item("MaterialDeptName"), _
                                    dtInitData.Rows(i).Item("MaterialID"), _
                                    dtInitData.Rows(i).Item("MaterialCode"), _
                                    dtInitData.Rows(i).Item("MaterialName"), _
                                    dtStockcardColumn, dtResult, False, True, 99, 0, 99)

                ' The range is inclusive. When dateFrom is after dateTo, no day rows are made, but
                ' the total row is still added.
                While viewDate <= dateTo 'Loop By Date Add.
                    stepText = "Insert Material Detail Into StockCard : " & dtInitData.Rows(i).Item("MaterialName")
                    rowInsert = DataRowForMaterialDataIntoStockcardDataTable( _
                                            dtInitData.Rows(i).Item("MaterialGroupID"), _
                                            dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                            dtInitData.Rows(i).Item("MaterialGroupName"), _
                                            dtInitData.Rows(i).Item("MaterialDeptID"), _
                                            dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                            dtInitData.Rows(i).Item("MaterialDeptName"), _
                                            dtInitData.Rows(i).Item("MaterialID"), _
                                            dtInitData.Rows(i).Item("MaterialCode"), _
                                            dtInitData.Rows(i).Item("MaterialName"), _
                                            dtStockcardColumn, dtResult, False, True, _
                                            viewDate.Year, viewDate.Month, viewDate.Day)

                    ' Only the first day takes its opening from dtInitData; every later day opens
                    ' with the previous day's Summary. Example: an opening of 100, with a day-one
                    ' movement of -10 and a sale of -5, closes at 85, so day two opens at 85.
                    If viewDate = dateFrom Then 'View initial amount only for first date.
                        If Not IsDBNull(dtInitData.Rows(i).Item("InitAmount")) Then
                            initAmount = dtInitData.Rows(i).Item("InitAmount")
                        Else
                            initAmount = 0
                        End If

                        ' The total row keeps the raw first-day opening, which is converted with
                        ' the other totals at the end.
                        rMaterialForEachDate.Item(dtStockcardColumn.Rows(colInitAmount).Item("ColumnName")) = initAmount
                    Else 'Run Result
                        initAmount = startBalanceAmount
                    End If

                    tmpNumberText = Format(initAmount / unitRatio, displayFormat)
                    If colInitAmount <> -1 Then
                        rowInsert.Item(dtStockcardColumn.Rows(colInitAmount).Item("ColumnName")) = tmpNumberText
                    End If
                    ' It is safe to zero these here because initAmount already holds the carried
                    ' balance.
                    startBalanceAmount = 0
                    amountLeft = 0
                    actualUseAmount = 0

                    stepText = "Insert Material Movement Into StockCard : " & dtInitData.Rows(i).Item("MaterialName") & ", Date = " & Format(viewDate, "dd/MM/yyyy")
                    ' Movement columns are found by ColumnType, not by position. Each is filled
                    ' from the row that matches this material, group and day.
                    tmpDRMovementsFound = dtStockcardColumn.Select("ColumnType = " & COLUMNTYPE_STOCKMOVEMENT)
                    For j = 0 To tmpDRMovementsFound.Length - 1
                        ' This builds a filter such as "MaterialID = 5 AND DocumentTypeGroupID = 7
                        ' AND DocumentYear = y AND DocumentMonth = m AND DocumentDay = d"; only
                        ' the first match is used.
                        tmpNumberText = "MaterialID = " & materialID & " AND DocumentTypeGroupID = " & tmpDRMovementsFound(j).Item("DocumentTypeGroupID") & " AND " &
                                        " DocumentYear = " & viewDate.Year & " AND DocumentMonth = " & viewDate.Month & " AND DocumentDay = " & viewDate.Day
                        rowsFound = dtMovement.Select(tmpNumberText)
                        If rowsFound.Length > 0 Then
                            If Not IsDBNull(rowsFound(0).Item("MovementAmount")) Then
                                movementAmount = rowsFound(0).Item("MovementAmount")
                            Else
                                movementAmount = 0
                            End If

                            '======================================================================================
                            tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                            If colStartMovementAmount <> -1 Then
                                rowInsert.Item(tmpDRMovementsFound(j).Item("ColumnName")) = tmpNumberText
                            End If
                            '======================================================================================
                            amountLeft = amountLeft + movementAmount
                            ' The total row's cells are String columns. The raw sum is written
                            ' back as text and read again through implicit conversion, so totals
                            ' stay in small units until the end.
                            If movementAmount <> 0 Then
                                columnTotal = rMaterialForEachDate.Item(tmpDRMovementsFound(j).Item("ColumnName"))
                                rMaterialForEachDate.Item(tmpDRMovementsFound(j).Item("ColumnName")) = columnTotal + movementAmount
                            End If
                            If rowsFound(0).Item("ActualCost") > 0 Then
                                actualUseAmount = actualUseAmount + movementAmount
                            End If
                        Else

                            ' A day with no row for the group shows a formatted 0.
                            movementAmount = 0

                            '======================================================================================
                            tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                            rowInsert.Item(tmpDRMovementsFound(j).Item("ColumnName")) = tmpNumberText

                        End If
                    Next

                    '======================================================================================
                    'Amount of document types that are not in any document type group.
                    '======================================================================================
                    If colUnknownMapping <> -1 Then
                        ' As in the summary view, the day's unknown-mapping amount enters the
                        ' ending, summary, actual use and the next day's opening.
                        tmpNumberText = "MaterialID = " & materialID & " AND DocumentTypeGroupID = " & COLUMNTYPE_UNKNOWNMAPPING & " AND  DocumentYear = " & Year(viewDate) & " AND DocumentMonth = " & Month(viewDate) & " AND DocumentDay = " & Day(viewDate)
                        rowsFoundForUnknownMapping = dtMovement.Select(tmpNumberText)
                        If rowsFoundForUnknownMapping.Length > 0 Then
                            If Not IsDBNull(rowsFoundForUnknownMapping(0).Item("MovementAmount")) Then
                                movementAmount = rowsFoundForUnknownMapping(0).Item("MovementAmount")
                            Else
                                movementAmount = 0
                            End If
                            tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                            If colStartMovementAmount <> -1 Then
                                rowInsert.Item(dtStockcardColumn.Rows(colUnknownMapping).Item("ColumnName")) = tmpNumberText
                                If movementAmount <> 0 Then
                                    columnTotal = rMaterialForEachDate.Item(dtStockcardColumn.Rows(colUnknownMapping).Item("ColumnName"))
                                    rMaterialForEachDate.Item(dtStockcardColumn.Rows(colUnknownMapping).Item("ColumnName")) = columnTotal + movementAmount
                                End If
                            End If
                            amountLeft = amountLeft + movementAmount
                            actualUseAmount = actualUseAmount + movementAmount
                        End If
                    End If

                    ' Ending = opening + movements + unmapped amount. For example, an opening of
                    ' 100 and a -10 movement give 90.
                    amountLeft = amountLeft + initAmount
                    rowInsert.Item(dtStockcardColumn.Rows(colEndingAmount).Item("ColumnName")) = Format(amountLeft / unitRatio, displayFormat)
                    ' The total row's Ending is overwritten each day, so it ends with the last
                    ' day's value, not a sum.
                    rMaterialForEachDate.Item(dtStockcardColumn.Rows(colEndingAmount).Item("ColumnName")) = amountLeft

                    stepText = "Insert Material Sale Detail Into StockCard : " & dtInitData.Rows(i).Item("MaterialName") & ", Date = " & Format(viewDate, "dd/MM/yyyy")
                    ' Sale columns are handled like movement columns but filtered from dtSale.
                    tmpDRMovementsFound = dtStockcardColumn.Select("ColumnType = " & COLUMNTYPE_SALEMOVEMENT)
                    For j = 0 To tmpDRMovementsFound.Length - 1
                        tmpNumberText = "MaterialID = " & materialID & " AND DocumentTypeGroupID = " & tmpDRMovementsFound(j).Item("DocumentTypeGroupID") & " AND " &
                                        " DocumentYear = " & viewDate.Year & " AND DocumentMonth = " & viewDate.Month & " AND DocumentDay = " & viewDate.Day
                        rowsFound = dtSale.Select(tmpNumberText)
                        If rowsFound.Length > 0 Then
                            If Not IsDBNull(rowsFound(0).Item("MovementAmount")) Then
                                movementAmount = rowsFound(0).Item("MovementAmount")
                            Else
                                movementAmount = 0
                            End If

                            '======================================================================================
                            tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                            If colStartMovementAmount <> -1 Then
                                rowInsert.Item(tmpDRMovementsFound(j).Item("ColumnName")) = tmpNumberText
                            End If
                            '======================================================================================
                            amountLeft = amountLeft + movementAmount
                            If movementAmount <> 0 Then
                                columnTotal = rMaterialForEachDate.Item(tmpDRMovementsFound(j).Item("ColumnName"))
                                rMaterialForEachDate.Item(tmpDRMovementsFound(j).Item("ColumnName")) = columnTotal + movementAmount
                            End If
                            If rowsFound(0).Item("ActualCost") > 0 Then
                                actualUseAmount = actualUseAmount + movementAmount
                            End If
                        Else
                            movementAmount = 0

                            '======================================================================================
                            tmpNumberText = Format(movementAmount / unitRatio, displayFormat)
                            rowInsert.Item(tmpDRMovementsFound(j).Item("ColumnName")) = tmpNumberText
                        End If
                    Next
                    ' Summary = Ending plus the day's sales. In the example, 90 and a -5 sale give
                    ' 85.
                    If colSummaryAmount <> -1 Then
                        rowInsert.Item(dtStockcardColumn.Rows(colSummaryAmount).Item("ColumnName")) = Format(amountLeft / unitRatio, displayFormat)
                    End If

                    startBalanceAmount = amountLeft 'เก็บเพื่อรองรับการบวกยอดไปยัง Loop ต่อไป.
                    ' Like Ending, the total row's Summary keeps only the last day's value.
                    rMaterialForEachDate.Item(dtStockcardColumn.Rows(colSummaryAmount).Item("ColumnName")) = startBalanceAmount
                    ' Actual use accumulates across days in the total row. Days with -15 and -7
                    ' give -22 there, while the day rows show -15 and -7.
                    If colActualUse <> -1 Then
                        rowInsert.Item(dtStockcardColumn.Rows(colActualUse).Item("ColumnName")) = Format(actualUseAmount / unitRatio, displayFormat)
                        columnTotal = rMaterialForEachDate.Item(dtStockcardColumn.Rows(colActualUse).Item("ColumnName"))
                        rMaterialForEachDate.Item(dtStockcardColumn.Rows(colActualUse).Item("ColumnName")) = columnTotal + actualUseAmount
                    End If

                    If unitPosition = -1 Then
                        rowInsert.Item("UnitName") = dtInitData.Rows(i).Item("UnitSmallName")
                    Else
                        rowInsert.Item("UnitName") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
                    End If

                    ' Each day's large-unit text is built from that day's Summary.
                    rowInsert.Item("AmountInLargeUnit") = UtilModule.MaterialAmountInLargeUnit(dtInitData, i, dtInitData.Rows(i).Item("MaterialID"), amountLeft, dtInitData.Rows(i).Item("UnitSmallName"), displayFormat)

                    dtResult.Rows.Add(rowInsert)

                    ' Advances one day; the loop stops after dateTo.
                    viewDate = viewDate.AddDays(1)

                End While 'Loop By Date Add.

                'Insert Sum For Each Material.
                For j = 0 To dtStockcardColumn.Rows.Count - 1
                    If IsNumeric(rMaterialForEachDate.Item(dtStockcardColumn.Rows(j).Item("ColumnName"))) Then
                        columnTotal = rMaterialForEachDate.Item(dtStockcardColumn.Rows(j).Item("ColumnName"))
                        rMaterialForEachDate.Item(dtStockcardColumn.Rows(j).Item("ColumnName")) = Format(columnTotal / unitRatio, displayFormat)
                    End If
                Next
                If unitPosition = -1 Then
                    rMaterialForEachDate.Item("UnitName") = dtInitData.Rows(i).Item("UnitSmallName")
                Else
                    rMaterialForEachDate.Item("UnitName") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
                End If
                ' The total row is added after the day rows, so each material's total follows its
                ' days.
                dtResult.Rows.Add(rMaterialForEachDate)

            Next

            resultText = ""
        Catch ex As Exception
            ' Same error path as the summary grid: the stage text and the exception are logged and
            ' an empty table is returned.
            resultText = stepText & vbLf & ex.ToString
            Call StockcardSQL.InsertErrorDetail(dbUtil, docConn, "StockCardViewDetail Error : " & resultText)
            dtResult = New DataTable
        End Try

        Return dtResult

    End Function

    ''' <summary>
    ''' Creates, but does not add, a row for dtStockData, filling the identity fields and default
    ''' values for the other columns. The flags must match those dtStockData was created with,
    ''' because DataRow.Item throws ArgumentException for a column the table lacks.
    ''' </summary>
    Private Shared Function DataRowForMaterialDataIntoStockcardDataTable(ByVal materialGroupID As Integer, ByVal materialGroupCode As String, ByVal materialGroupName As String, _
                                                           ByVal materialDeptID As Integer, ByVal materialDeptCode As String, ByVal materialDeptName As String, _
                                                           ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, _
                                                           ByVal dtStockcardColumn As DataTable, ByVal dtStockData As DataTable, _
                                                           ByVal forStockCount As Boolean, ByVal forDisplayEachDate As Boolean, _
                                                           ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docDay As Integer) As DataRow
        Dim i As Integer
        Dim rowInsert As DataRow

        rowInsert = dtStockData.NewRow
        rowInsert.Item("MaterialGroupID") = materialGroupID
        rowInsert.Item("MaterialGroupCode") = materialGroupCode
        rowInsert.Item("MaterialGroupName") = materialGroupName
        rowInsert.Item("MaterialDeptID") = materialDeptID
        rowInsert.Item("MaterialDeptCode") = materialDeptCode
        rowInsert.Item("MaterialDeptName") = materialDeptName
        rowInsert.Item("MaterialID") = materialID
        rowInsert.Item("MaterialCode") = materialCode
        rowInsert.Item("MaterialName") = materialName

        ' Stock-count rows start with empty unit text and zero ids and ratios. Display rows start
        ' with empty unit text and empty large-unit text.
        If forStockCount = True Then
            rowInsert.Item("StockCountUnitName") = ""
            rowInsert.Item("UnitSmallID") = 0
            rowInsert.Item("UnitLargeID") = 0
            rowInsert.Item("UnitLargeRatio") = 0
            rowInsert.Item("UnitSmallRatio") = 0
        Else
            rowInsert.Item("UnitName") = ""
            rowInsert.Item("AmountInLargeUnit") = ""
        End If
        If forDisplayEachDate = True Then
            rowInsert.Item("DocumentYear") = docYear
            rowInsert.Item("DocumentMonth") = docMonth
            rowInsert.Item("DocumentDay") = docDay
        End If

        ' Layout cells start at 0 for each-day and stock-count rows so they can be summed, and at
        ' "" for display rows so unfilled cells show blank.
        For i = 0 To dtStockcardColumn.Rows.Count - 1
            If forDisplayEachDate = True Then
                rowInsert.Item(dtStockcardColumn.Rows(i).Item("ColumnName")) = 0
            Else
                If forStockCount = False Then
                    rowInsert.Item(dtStockcardColumn.Rows(i).Item("ColumnName")) = ""
                Else
                    rowInsert.Item(dtStockcardColumn.Rows(i).Item("ColumnName")) = 0
                End If
            End If
        Next
        Return rowInsert
    End Function

    ''' <summary>
    ''' Lists materials whose unit setup is incomplete, using the rows StockcardSQL gathered for
    ''' reportID (an Integer here). It returns them as display text with a reason per material.
    ''' </summary>
    Public Shared Function ListMissingUnitMaterialDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                         ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                         ByVal reportID As Integer) As DataTable
        Dim dtMissingResult As DataTable

        dtMissingResult = StockcardSQL.ListMaterialMissingUnit(dbUtil, docConn, 1, reportID, _
                                                               orderingType, orderGroup, orderDept, orderMaterial)

        Return InsertMissingUnitMaterialDataIntoDataTable(dtMissingResult)
    End Function
    ''' <summary>
    ''' Turns the missing-unit rows into a text table, keeping the first row of each material and
    ''' replacing the MissingType code with a reason text.
    ''' </summary>
    Private Shared Function InsertMissingUnitMaterialDataIntoDataTable(ByVal dtMissingResult As DataTable) As DataTable
        Dim dtResult As DataTable
        Dim rowInsert As DataRow
        Dim i As Integer
        Dim tempMaterialID As Integer
        Dim showMissingType As String

        ' (CASE WHEN SubTable.MaterialSmallUnitID IS NULL THEN 3 
        ' WHEN SubTable.MaterialLargeUnitID IS NULL THEN 2
        ' WHEN SubTable.MaterialUnitRatio IS NULL THEN 1                                                    
        ' ELSE 0 END) AS MissingType

        dtResult = New DataTable
        ' Every column is String, so ids are kept as text.
        dtResult.Columns.Add("MaterialGroupID", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialDeptID", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtResult.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtResult.Columns.Add("MissingReason", Type.GetType("System.String"))

        For i = 0 To dtMissingResult.Rows.Count - 1
            ' Same skip as the grids: later rows of the material just handled are passed over, and
            ' Exit For ends the walk when skipping runs past the end.
            While tempMaterialID = dtMissingResult.Rows(i).Item("MaterialID")
                i = i + 1
                If i >= dtMissingResult.Rows.Count Then
                    Exit For
                End If
            End While
            tempMaterialID = dtMissingResult.Rows(i).Item("MaterialID")

            rowInsert = dtResult.NewRow
            rowInsert.Item("MaterialGroupID") = dtMissingResult.Rows(i).Item("MaterialGroupID")
            rowInsert.Item("MaterialGroupCode") = dtMissingResult.Rows(i).Item("MaterialGroupCode")
            rowInsert.Item("MaterialGroupName") = dtMissingResult.Rows(i).Item("MaterialGroupName")
            rowInsert.Item("MaterialDeptID") = dtMissingResult.Rows(i).Item("MaterialDeptID")
            rowInsert.Item("MaterialDeptCode") = dtMissingResult.Rows(i).Item("MaterialDeptCode")
            rowInsert.Item("MaterialDeptName") = dtMissingResult.Rows(i).Item("MaterialDeptName")
            rowInsert.Item("MaterialID") = dtMissingResult.Rows(i).Item("MaterialID")
            rowInsert.Item("MaterialCode") = dtMissingResult.Rows(i).Item("MaterialCode")
            rowInsert.Item("MaterialName") = dtMissingResult.Rows(i).Item("MaterialName")

            ' Follows the CASE above: code 1 (no ratio) takes the first text, 2 (no large unit)
            ' the second, and 3 (no small unit) the third. Any other code, including 0, takes the
            ' last text.
            Select Case dtMissingResult.Rows(i).Item("MissingType")
                Case 1
                    showMissingType = "มีการกำหนดหน่วยเล็กแต่ไม่มีการกำหนดอัตราส่วนระหว่างหน่วย"
                Case 2
                    showMissingType = "ไม่พบหน่วยใหญ่จากอัตราส่วนระหว่างหน่วยเล็กกับหน่วยใหญ่"
                Case 3
                    showMissingType = "ไม่ได้กำหนดหน่วยหรือหน่วยถูกลบไปแล้ว"
                Case Else
                    showMissingType = "อื่นๆ"
            End Select
            rowInsert.Item("MissingReason") = showMissingType

            dtResult.Rows.Add(rowInsert)
        Next
        Return dtResult
    End Function
    ''' <summary>
    ''' Schema of the in/out ledger. The In, Out and balance columns are String and hold text
    ''' formatted by the caller. DocumentAmount keeps a raw figure, and LineType tells the line
    ''' kinds apart.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardInOutAmount() As DataTable
        Dim dtData As New DataTable

        dtData.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialName", Type.GetType("System.String"))

        dtData.Columns.Add("DocumentDate", Type.GetType("System.DateTime"))
        dtData.Columns.Add("DocumentNumber", Type.GetType("System.String"))
        dtData.Columns.Add("InAmount", Type.GetType("System.String"))
        dtData.Columns.Add("OutAmount", Type.GetType("System.String"))
        dtData.Columns.Add("BalanceAmount", Type.GetType("System.String"))
        dtData.Columns.Add("UnitName", Type.GetType("System.String"))
        dtData.Columns.Add("DocumentAmount", Type.GetType("System.Decimal"))
        dtData.Columns.Add("DocumentTypeID", Type.GetType("System.Int32"))
        dtData.Columns.Add("DocumentTypeName", Type.GetType("System.String"))
        dtData.Columns.Add("DocumentID", Type.GetType("System.Int32"))
        dtData.Columns.Add("ShopID", Type.GetType("System.Int32"))
        dtData.Columns.Add("LineType", Type.GetType("System.Int32"))
        Return dtData
    End Function
    ''' <summary>
    ''' Appends one ledger line. Header, summary and blank lines pass Nothing for docDate and -1 or
    ''' empty values for the fields they do not use.
    ''' </summary>
    Private Shared Sub InsertDataIntoStockInOutDataTable(ByRef dtStockData As DataTable, _
                                                         ByVal materialGroupID As Integer, ByVal materialGroupCode As String, ByVal materialGroupName As String, _
                                                         ByVal materialDeptID As Integer, ByVal materialDeptCode As String, ByVal materialDeptName As String, _
                                                         ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, _
                                                         ByVal docDate As Date, ByVal docNumber As String, _
                                                         ByVal inAmount As String, ByVal outAmount As String, ByVal currentAmount As String, _
                                                         ByVal unitName As String, ByVal docAmount As Decimal, _
                                                         ByVal docID As Integer, ByVal docShopID As Integer, _
                                                         ByVal docTypeID As Integer, ByVal docTypeName As String, _
                                                         ByVal lineType As Integer)
        Dim rInsert As DataRow

        rInsert = dtStockData.NewRow
        rInsert.Item("MaterialGroupID") = materialGroupID
        rInsert.Item("MaterialGroupCode") = materialGroupCode
        rInsert.Item("MaterialGroupName") = materialGroupName
        rInsert.Item("MaterialDeptID") = materialDeptID
        rInsert.Item("MaterialDeptCode") = materialDeptCode
        rInsert.Item("MaterialDeptName") = materialDeptName
        rInsert.Item("MaterialID") = materialID
        rInsert.Item("MaterialCode") = materialCode
        rInsert.Item("MaterialName") = materialName

        rInsert.Item("DocumentDate") = docDate
        rInsert.Item("DocumentNumber") = docNumber
        rInsert.Item("InAmount") = inAmount
        rInsert.Item("OutAmount") = outAmount
        rInsert.Item("BalanceAmount") = currentAmount
        rInsert.Item("UnitName") = unitName
        rInsert.Item("DocumentAmount") = docAmount
        rInsert.Item("DocumentTypeID") = docTypeID
        rInsert.Item("DocumentTypeName") = docTypeName
        rInsert.Item("DocumentID") = docID
        rInsert.Item("ShopID") = docShopID
        rInsert.Item("LineType") = lineType

        dtStockData.Rows.Add(rInsert)
    End Sub
    ''' <summary>
    ''' Passes language id 2 to the full overload.
    ''' </summary>
    Public Shared Function CreateStockCardInOutForBackOffice(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                             ByVal viewStockType As ViewStockCardType, _
                                                             ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                             ByVal invID As Integer, _
                                                             ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                             ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                             ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                                             ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                             ByVal numberDecimalInFormat As Integer, _
                                                             ByVal reportID As String, _
                                                             ByRef dtStockcardData As DataTable, ByRef resultText As String) As Boolean
        Return CreateStockCardInOutForBackOffice(dbUtil, docConn, viewStockType, _
                                                 viewOnlyMaterialHasMovement, _
                                                 2, invID, dayFrom, monthFrom, yearFrom, dayTo, monthTo, _
                                                 yearTo, materialGroupID, materialDeptID, materialCode, _
                                                 orderingType, orderGroup, orderDept, orderMaterial, numberDecimalInFormat, _
                                                 reportID, dtStockcardData, resultText)
    End Function

    ''' <summary>
    ''' Back-office entry for the in/out ledger. It builds the dates, checks the inventory's listing
    ''' setting and calls StockcardInOutViewDetail. A False from the detail passes through, with the
    ''' detail's errorText in resultText. An exception here returns False with tmpText and the
    ''' exception.
    ''' </summary>
    Public Shared Function CreateStockCardInOutForBackOffice(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                             ByVal viewStockType As ViewStockCardType, _
                                                             ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                             ByVal langID As Integer, _
                                                             ByVal invID As Integer, _
                                                             ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                             ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                             ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                                             ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                             ByVal numberDecimalInFormat As Integer, _
                                                             ByVal reportID As String, _
                                                             ByRef dtStockcardData As DataTable, ByRef resultText As String) As Boolean
        Dim dateFrom As Date
        Dim dateTo As Date
        Dim viewMaterialFromMonthlyStock As Boolean
        Dim tmpText As String

        tmpText = ""
        ' Evaluated before the Try, so a failure here reaches the caller as an exception.
        viewMaterialFromMonthlyStock = StockcardSQL.IsListMaterialFromMonthlyStockMaterial(dbUtil, docConn, invID)

        Try
            dateFrom = New Date(yearFrom, monthFrom, dayFrom)
            dateTo = New Date(yearTo, monthTo, dayTo)

            ' tmpText separates failures before the detail call, such as an invalid date, from
            ' failures after it, where tmpText has been reset to "".
            tmpText = "Before GoTo StockInOutViewDetail Function"
            If Not StockcardInOutViewDetail(dbUtil, docConn, viewMaterialFromMonthlyStock, _
                                viewStockType, viewOnlyMaterialHasMovement, _
                                invID, dateFrom, dateTo, materialGroupID, materialDeptID, materialCode, _
                                orderingType, orderGroup, orderDept, orderMaterial, _
                                langID, _
                                numberDecimalInFormat, _
                                reportID, dtStockcardData, resultText) Then

                Return False
            End If

            tmpText = ""

        Catch ex As Exception
            resultText = tmpText & vbLf & ex.ToString
            Return False
        End Try
        Return True
    End Function

    Public Shared Function StockcardInOutViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                    ByVal isListMaterialFromMonthlyStock As Boolean, _
                                                    ByVal viewStockType As ViewStockCardType, _
                                                    ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                    ByVal invID As Integer, _
                                                    ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                    ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                                    ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                    ByVal langID As Integer, _
                                                    ByVal numberDecimalInFormat As Integer, _
                                                    ByVal reportID As String, _
                                                    ByRef dtStockData As DataTable, _
                                                    ByRef errorText As String) As Boolean
        Return StockcardInOutViewDetail(dbUtil, docConn, VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, isListMaterialFromMonthlyStock, viewStockType, _
                                    viewOnlyMaterialHasMovement, _
                                    invID, _
                                    dateFrom, dateTo, _
                                    materialGroupID, materialDeptID, materialCode, _
                                    orderingType, orderGroup, orderDept, orderMaterial, _
                                    langID, _
                                    numberDecimalInFormat, _
                                    reportID, dtStockData, errorText)
    End Function
    ''' <summary>
    ''' Builds the in/out ledger. Per material it writes, in order: optional group and dept header
    ''' lines, a material name line, an opening line and one line per movement document with its In
    ''' or Out amount and running balance. After those come a summary line with the In and Out
    ''' totals and the movement count, and a blank line between materials. Balances are kept in
    ''' small units and shown divided by UnitSmallRatio. On error it logs, sets errorText, places an
    ''' empty table in dtStockData and returns False.
    ''' </summary>
    Public Shared Function StockcardInOutViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                    ByVal stockCardGroupingType As Integer, _
                                                    ByVal isListMaterialFromMonthlyStock As Boolean, _
                                                    ByVal viewStockType As ViewStockCardType, _
                                                    ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                    ByVal invID As Integer, _
                                                    ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                    ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialCode As String, _
                                                    ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                    ByVal langID As Integer, _
                                                    ByVal numberDecimalInFormat As Integer, _
                                                    ByVal reportID As String, _
                                                    ByRef dtStockData As DataTable, _
                                                    ByRef errorText As String) As Boolean
        Dim movementRow As Integer
        Dim currentGroupID As Integer
        Dim currentDeptID As Integer
        Dim materialID As Integer
        Dim movementCount As Integer

        Dim dtInitData As DataTable
        Dim dtMovement As DataTable
        Dim dtMaterialUnit As DataTable
        Dim dtLanguage As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim unitRatio As Decimal
        Dim unitPosition As Integer
        Dim displayDocNumber As String
        Dim displayFormat As String
        Dim displayTEMPLATECODE As Boolean
        Dim balanceAmount As Decimal
        Dim inAmount As Decimal
        Dim outAmount As Decimal
        Dim movementAmount As Decimal
        Dim movementDate As Date

        Dim displayDocHeader As String
        Dim displayInAmount As String
        Dim displayOutAmount As String
        Dim displayMovementAmount As String
        Dim largeUnitName As String
        Dim viewStockType_Integer As Integer

        ' These three setup reads run before the Try, so their exceptions reach the caller instead
        ' of errorText.
        dtLanguage = POSInventoryLangModule.POSInventoryLangModule.GetLanguageDataTable(dbUtil, docConn, 2, 1)

        displayTEMPLATECODE = StockcardSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)

        ' Shared state: the year setting stored in GlobalVariable is what GetDocumentHeader
        ' receives below, so it must be set before the loop.
        GlobalVariable.DocYearSettingType = StockcardSQL.GetDocumentYearSetting(dbUtil, docConn)

        Dim stepText As String = ""

        Try
            stepText = "Start StockInOut ViewDetail"

            displayFormat = StockcardSQL.GetMaterialQtyFormat(dbUtil, docConn)
            If displayFormat = "" Then
                displayFormat = "#,##0."
                For i = 0 To numberDecimalInFormat - 1
                    displayFormat = displayFormat & "#"
                Next
            End If
            If isListMaterialFromMonthlyStock = True Then
                viewStockType_Integer = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK
            Else
                viewStockType_Integer = GlobalVariable.LISTMATERIAL_ALL
            End If

            stepText = "Create Summary Temp Table"
            ' Unlike the grids, this passes the language id through and takes the view type from
            ' the caller.
            Call StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, docConn, _
                                                stockCardGroupingType, STOCKCARDFORM_DEFAULT, viewStockType_Integer, 0, _
                                                   viewStockType, invID, dateFrom, dateTo, _
                                                   materialGroupID, materialDeptID, materialCode, _
                                                   0, 0, langID, _
                                                   reportID, viewOnlyMaterialHasMovement, _
                                                   orderingType, orderGroup, orderDept, orderMaterial, _
                                                   "", False)
            dtInitData = StockcardSQL.StockcardInitAmount(dbUtil, docConn, reportID, viewOnlyMaterialHasMovement)
            ' Each movement row becomes one ledger line, so it carries the document fields used
            ' for numbering.
            dtMovement = StockcardSQL.StockcardMovementInOutDetail(dbUtil, docConn, reportID, viewOnlyMaterialHasMovement)
            dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)
            StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

            stepText = "Create DataTable For Stock InOut Amount"
            dtStockData = CreateDataTableForStockCardInOutAmount()

            movementRow = 0

            stepText = "Start Insert Data Into DataTable For Stock InOut Amount"
            ' Same first-row-per-material walk as the grids.
            For i = 0 To dtInitData.Rows.Count - 1 'List All Material
                While materialID = dtInitData.Rows(i).Item("MaterialID")
                    i = i + 1
                    If i >= dtInitData.Rows.Count Then
                        Exit For
                    End If
                End While
                materialID = dtInitData.Rows(i).Item("MaterialID")

                ' Header lines follow the grid's rule: with orderingType 0, one line per change of
                ' group id or dept id.
                If orderingType = 0 Then
                    If currentGroupID <> dtInitData.Rows(i).Item("MaterialGroupID") Then
                        stepText = "Insert New MaterialGroup"
                        Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                                                dtInitData.Rows(i).Item("MaterialGroupID"), _
                                                                dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                                                dtInitData.Rows(i).Item("MaterialGroupName"), _
                                                                -1, "", "", -1, "", "", _
                                                                Nothing, "", "", "", "", "", 0, _
                                                                0, 0, 0, "", LINETYPE_MATERIALGROUPDEPT) 'Insert New Row Of Material Group.
                        currentGroupID = dtInitData.Rows(i).Item("MaterialGroupID")
                    End If
                    If currentDeptID <> dtInitData.Rows(i).Item("MaterialDeptID") Then
                        stepText = "Insert New MaterialDept"
                        Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                                                dtInitData.Rows(i).Item("MaterialGroupID"), _
                                                                dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                                                dtInitData.Rows(i).Item("MaterialGroupName"), _
                                                                dtInitData.Rows(i).Item("MaterialDeptID"), _
                                                                dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                                                dtInitData.Rows(i).Item("MaterialDeptName"), -1, "", "", _
                                                                Nothing, "", "", "", "", "", 0, 0, 0, 0, "", LINETYPE_MATERIALGROUPDEPT) 'Insert New Row Of MaterialDept.
                        currentDeptID = dtInitData.Rows(i).Item("MaterialDeptID")
                    End If
                End If

                ' Unit lookup works as in the grids.
                unitPosition = -1
                unitRatio = 1
                For j = 0 To dtMaterialUnit.Rows.Count - 1
                    If materialID = dtMaterialUnit.Rows(j).Item("MaterialID") Then
                        unitPosition = j
                        unitRatio = dtMaterialUnit.Rows(j).Item("UnitSmallRatio")
                        Exit For
                    End If
                Next

                ' The totals and the count restart for every material.
                balanceAmount = 0
                inAmount = 0
                outAmount = 0
                movementCount = 0

                displayDocNumber = dtInitData.Rows(i).Item("MaterialCode")
                displayDocHeader = dtInitData.Rows(i).Item("MaterialName")
                ' largeUnitName is the name shown with every amount of this material, matching the
                ' divisor.
                If unitPosition = -1 Then
                    largeUnitName = dtInitData.Rows(i).Item("UnitSmallName")
                Else
                    largeUnitName = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
                End If

                ' The material name line carries the identity and the unit name but no amounts.
                stepText = "Insert New Material Data."
                'Insert Material Name Row.
                Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                               dtInitData.Rows(i).Item("MaterialGroupID"), _
                                               dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                               dtInitData.Rows(i).Item("MaterialGroupName"), _
                                               dtInitData.Rows(i).Item("MaterialDeptID"), _
                                               dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                               dtInitData.Rows(i).Item("MaterialDeptName"), _
                                               dtInitData.Rows(i).Item("MaterialID"), _
                                               dtInitData.Rows(i).Item("MaterialCode"), _
                                               dtInitData.Rows(i).Item("MaterialName"), _
                                               Nothing, "", "", "", "", largeUnitName, 0, 0, 0, 0, "", LINETYPE_MATERIALNAME)

                displayDocHeader = ""
                ' The opening caption comes from the language table for langID, with the given
                ' text as the default.
                displayInAmount = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(dtLanguage, langID, 1, "ยอดยกมา")
                displayOutAmount = ""

                ' The running balance starts at the opening; DBNull counts as 0.
                If Not IsDBNull(dtInitData.Rows(i).Item("InitAmount")) Then
                    balanceAmount = dtInitData.Rows(i).Item("InitAmount")
                Else
                    balanceAmount = 0
                End If
                displayMovementAmount = Format(balanceAmount / unitRatio, displayFormat)

                stepText = "Insert Init Amount."
                ' The opening line passes the raw opening in DocumentAmount and the monthly stock type.
                ' Its In column holds the caption text rather than a number, and its balance
                ' column holds the opening.
                Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                               dtInitData.Rows(i).Item("MaterialGroupID"), _
                                               dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                               dtInitData.Rows(i).Item("MaterialGroupName"), _
                                               dtInitData.Rows(i).Item("MaterialDeptID"), _
                                               dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                               dtInitData.Rows(i).Item("MaterialDeptName"), _
                                               dtInitData.Rows(i).Item("MaterialID"), _
                                               dtInitData.Rows(i).Item("MaterialCode"), _
                                               dtInitData.Rows(i).Item("MaterialName"), _
                                               Nothing, displayDocHeader, displayInAmount, displayOutAmount, displayMovementAmount, largeUnitName, balanceAmount, _
                                               0, 0, DOCUMENTTYPE_MONTHLYSTOCK, "", LINETYPE_INITAMOUNT) 'Insert Init Amount.               

                ' Same cursor walk as the grids, with an added stop on a row that has no
                ' DocumentDate.
                For j = movementRow To dtMovement.Rows.Count - 1
                    If dtMovement.Rows(j).Item("MaterialOrdering") < dtInitData.Rows(i).Item("MaterialOrdering") Then Continue For
                    If dtMovement.Rows(j).Item("MaterialID") <> dtInitData.Rows(i).Item("MaterialID") Then
                        movementRow = j
                        Exit For
                    End If
                    ' A row of this material with no DocumentDate ends its lines. The cursor moves
                    ' past that row, so the next material does not start on it.
                    If IsDBNull(dtMovement.Rows(j).Item("DocumentDate")) Then
                        movementRow = j + 1
                        Exit For
                    End If

                    movementDate = dtMovement.Rows(j).Item("DocumentDate")

                    Select Case dtMovement.Rows(j).Item("DocumentTypeID")
                        Case DOCUMENTTYPE_RECEIPT
                            ' A receipt is numbered with the receipt header format. All
                            ' other types use the document header with the year setting, plus the
                            ' template code when that option is on.
                            displayDocNumber = GetReceiptHeader(dtMovement.Rows(j).Item("DocumentTypeHeader"), dtMovement.Rows(j).Item("DocumentYear"), dtMovement.Rows(j).Item("DocumentMonth"), dtMovement.Rows(j).Item("DocumentNumber"))
                        Case Else
                            displayDocNumber = GetDocumentHeader(dtMovement.Rows(j).Item("DocumentTypeHeader"), dtMovement.Rows(j).Item("DocumentYear"), dtMovement.Rows(j).Item("DocumentMonth"), dtMovement.Rows(j).Item("DocumentNumber"), GlobalVariable.DocYearSettingType)
                            If displayTEMPLATECODE = True Then
                                If IsDBNull(dtMovement.Rows(j).Item("TemplateCode")) Then
                                    ' Writes "" into the source row, so the template helper gets a
                                    ' string instead of DBNull.
                                    dtMovement.Rows(j).Item("TemplateCode") = ""
                                End If
                                displayDocNumber = SetTemplateCodeToDocumentNumber(displayDocNumber, dtMovement.Rows(j).Item("TemplateCode"))
                            End If
                    End Select

                    If (Not IsDBNull(dtMovement.Rows(j).Item("DocumentTypeName"))) Then
                        displayDocHeader = dtMovement.Rows(j).Item("DocumentTypeName")
                    Else
                        displayDocHeader = ""
                    End If
                    If Not IsDBNull(dtMovement.Rows(j).Item("MovementAmount")) Then
                        movementAmount = dtMovement.Rows(j).Item("MovementAmount")
                    Else
                        movementAmount = 0
                    End If

                    ' MovementInStock picks the column: 1 and any other value show in In, and -1
                    ' shows in Out, always as an absolute value. The totals keep the sign, so
                    ' outAmount collects negative figures.
                    Select Case dtMovement.Rows(j).Item("MovementInStock")
                        Case 1
                            displayInAmount = Format(Math.Abs(movementAmount) / unitRatio, displayFormat)
                            displayOutAmount = ""
                            inAmount = inAmount + movementAmount
                        Case -1
                            displayInAmount = ""
                            displayOutAmount = Format(Math.Abs(movementAmount) / unitRatio, displayFormat)
                            outAmount = outAmount + movementAmount
                        Case Else
                            displayInAmount = Format(Math.Abs(movementAmount) / unitRatio, displayFormat)
                            displayOutAmount = ""
                            inAmount = inAmount + movementAmount
                    End Select

                    ' The balance adds the signed amount whatever the column. An opening of 50,
                    ' then +20 in and -15 out, gives balances of 70 and then 55.
                    balanceAmount = balanceAmount + movementAmount
                    displayMovementAmount = Format(balanceAmount / unitRatio, displayFormat)

                    stepText = "Insert Material In Out Data."
                    Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                                          dtInitData.Rows(i).Item("MaterialGroupID"), _
                                                          dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                                          dtInitData.Rows(i).Item("MaterialGroupName"), _
                                                          dtInitData.Rows(i).Item("MaterialDeptID"), _
                                                          dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                                          dtInitData.Rows(i).Item("MaterialDeptName"), _
                                                          dtInitData.Rows(i).Item("MaterialID"), _
                                                          dtInitData.Rows(i).Item("MaterialCode"), _
                                                          dtInitData.Rows(i).Item("MaterialName"), _
                                                          movementDate, displayDocNumber, displayInAmount, displayOutAmount, displayMovementAmount, _
                                                          largeUnitName, movementAmount, _
                                                          dtMovement.Rows(j).Item("DocumentID"), dtMovement.Rows(j).Item("ShopID"), dtMovement.Rows(j).Item("DocumentTypeID"), _
                                                          displayDocHeader, LINETYPE_MOVEMENTAMOUNT)

                    ' movementCount goes into the summary line's DocumentAmount.
                    movementCount = movementCount + 1

                Next

                stepText = "Insert Summary Material In-Out Data."
                ' Totals are shown as absolute values: in the example, In shows "20" and Out shows
                ' "15".
                displayInAmount = Format(Math.Abs(inAmount) / unitRatio, displayFormat)
                displayOutAmount = Format(Math.Abs(outAmount) / unitRatio, displayFormat)

                ' The summary line has -1 ids and no date; only its In, Out and DocumentAmount
                ' fields carry data.
                Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                              -1, "", "", -1, "", "", -1, "", "", Nothing, "", displayInAmount, displayOutAmount, "", "", movementCount, _
                                              0, 0, 0, "", LINETYPE_SUMMARYAMOUNT)
                ' No blank line follows the material at the last index.
                If i <> dtInitData.Rows.Count - 1 Then
                    Call InsertDataIntoStockInOutDataTable(dtStockData, _
                                                      -1, "", "", -1, "", "", -1, "", "", Nothing, "", "", "", "", "", 0, _
                                                      0, 0, 0, "", LINETYPE_BLANKLINE)
                End If
            Next
        Catch ex As Exception
            ' Lines already built are discarded, and dtStockData is replaced by an empty table.
            errorText = stepText & vbLf & ex.ToString
            Call StockcardSQL.InsertErrorDetail(dbUtil, docConn, "StockCardInOutViewDetail Error : " & errorText)
            dtStockData = New DataTable

            Return False
        End Try

        ' errorText is cleared only on success.
        errorText = ""
        Return True
    End Function

#Region "Function For Material Minimum Stock."
    ''' <summary>
    ''' Looks up the inventory's listing setting and calls the full overload with
    ''' enableDocumentGroupSetting False.
    ''' </summary>
    Public Shared Function MinimumStockViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                  ByVal inventoryID As Integer, ByVal startViewDate As Date, _
                                                  ByVal orderingType As Integer, ByVal orderGroup As Integer, _
                                                  ByVal orderDept As Integer, ByVal orderMaterial As Integer, ByVal staffID As Integer) As DataTable
        Dim isListMaterialFromMonthlyStock As Boolean
        isListMaterialFromMonthlyStock = StockcardSQL.IsListMaterialFromMonthlyStockMaterial(dbUtil, docConn, inventoryID)
        Return MinimumStockViewDetail(dbUtil, docConn, inventoryID, startViewDate, _
                                     isListMaterialFromMonthlyStock, _
                                     orderingType, orderGroup, _
                                     orderDept, orderMaterial, staffID, False)
    End Function
    ''' <summary>
    ''' Lists materials below their minimum stock for one inventory as display rows. Both the
    ''' minimum and the current amount are divided by UnitSmallRatio and formatted with a fixed
    ''' "#,##0.##". There is no error handling, so exceptions reach the caller.
    ''' </summary>
    Public Shared Function MinimumStockViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                  ByVal inventoryID As Integer, ByVal startViewDate As Date, _
                                                  ByVal isListMaterialFromMonthlyStock As Boolean, _
                                                  ByVal orderingType As Integer, ByVal orderGroup As Integer, _
                                                  ByVal orderDept As Integer, ByVal orderMaterial As Integer, ByVal staffID As Integer, _
                                                  ByVal enableDocumentGroupSetting As Boolean) As DataTable


        Dim dtMaterialUnit As DataTable
        Dim dtReportResult As DataTable
        Dim rowInsert As DataRow

        Dim i As Integer
        Dim j As Integer
        Dim unitRatio As Decimal
        Dim unitPosition As Integer

        dtReportResult = New DataTable
        dtReportResult.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtReportResult.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtReportResult.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtReportResult.Columns.Add("UnitName", Type.GetType("System.String"))
        dtReportResult.Columns.Add("MinimumAmount", Type.GetType("System.String"))
        dtReportResult.Columns.Add("CurrentAmount", Type.GetType("System.String"))

        ' dtMaterialUnit is handed to the query and read afterwards for the unit ratios.
        dtMaterialUnit = New DataTable
        Dim dtMinimumStockResult As DataTable = StockcardSQL.ListMinimumStockMaterial(dbUtil, docConn, _
                                                               isListMaterialFromMonthlyStock, _
                                                               inventoryID, 1, staffID, _
                                                               orderingType, orderGroup, _
                                                               orderDept, orderMaterial, startViewDate, _
                                                               enableDocumentGroupSetting, StockCardModule.ReturnLessThanMinimumStockType.LessThanMinimumStockAmount, dtMaterialUnit)

        ' The unit lookup is a linear scan per material; with no match the ratio stays 1.
        For i = 0 To dtMinimumStockResult.Rows.Count - 1
            unitPosition = -1
            unitRatio = 1
            For j = 0 To dtMaterialUnit.Rows.Count - 1
                If dtMaterialUnit.Rows(j).Item("MaterialID") = dtMinimumStockResult.Rows(i).Item("MaterialID") Then
                    unitPosition = j
                    unitRatio = dtMaterialUnit.Rows(j).Item("UnitSmallRatio")
                    Exit For
                End If
            Next

            rowInsert = dtReportResult.NewRow
            rowInsert.Item("MaterialGroupID") = dtMinimumStockResult.Rows(i).Item("MaterialGroupID")
            rowInsert.Item("MaterialGroupCode") = dtMinimumStockResult.Rows(i).Item("MaterialGroupCode")
            rowInsert.Item("MaterialGroupName") = dtMinimumStockResult.Rows(i).Item("MaterialGroupName")
            rowInsert.Item("MaterialDeptID") = dtMinimumStockResult.Rows(i).Item("MaterialDeptID")
            rowInsert.Item("MaterialDeptCode") = dtMinimumStockResult.Rows(i).Item("MaterialDeptCode")
            rowInsert.Item("MaterialDeptName") = dtMinimumStockResult.Rows(i).Item("MaterialDeptName")
            rowInsert.Item("MaterialID") = dtMinimumStockResult.Rows(i).Item("MaterialID")
            rowInsert.Item("MaterialCode") = dtMinimumStockResult.Rows(i).Item("MaterialCode")
            rowInsert.Item("MaterialName") = dtMinimumStockResult.Rows(i).Item("MaterialName")
            ' For example, a minimum of 60 small units with a ratio of 12 shows "5".
            rowInsert.Item("MinimumAmount") = Format(dtMinimumStockResult.Rows(i).Item("MinimumStock") / unitRatio, "#,##0.##")
            rowInsert.Item("CurrentAmount") = Format(dtMinimumStockResult.Rows(i).Item("CurrentAmount") / unitRatio, "#,##0.##")
            ' With no unit row the unit name is left empty, unlike the grids, which fall back to
            ' the small unit name.
            If unitPosition = -1 Then
                rowInsert.Item("UnitName") = ""
            Else
                rowInsert.Item("UnitName") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
            End If

            dtReportResult.Rows.Add(rowInsert)
        Next
        Return dtReportResult
    End Function
    Public Shared Function ReturnListOfMinimumStockDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                          ByVal inventoryID As Integer, ByVal viewDate As Date, _
                                                          ByVal isListMaterialFromMonthlyStock As Boolean, _
                                                          ByVal orderingType As Integer, ByVal orderGroup As Integer, _
                                                          ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                          ByVal includeEqualMinimumStock As Boolean, _
                                                          ByVal staffID As Integer, _
                                                          ByRef minimumStockList As List(Of MaterialForDisplayMinimumStock_Data), _
                                                          ByRef resultText As String) As Boolean
        Dim lessThanType As ReturnLessThanMinimumStockType

        If includeEqualMinimumStock = True Then
            lessThanType = ReturnLessThanMinimumStockType.LessOrEqualMinimumStockAmount
        Else
            lessThanType = ReturnLessThanMinimumStockType.LessThanMinimumStockAmount
        End If
        Return ReturnListOfMinimumStockDetail(dbUtil, docConn, inventoryID, viewDate, _
                                              isListMaterialFromMonthlyStock, orderingType, orderGroup, orderDept, orderMaterial, _
                                              lessThanType, staffID, _
                                              minimumStockList, resultText)
    End Function
    ''' <summary>
    ''' Returns the minimum-stock materials as data objects that carry both the raw small-unit
    ''' amounts and the amounts converted with the large and small ratios. Returns False with the
    ''' exception text on failure.
    ''' </summary>
    Public Shared Function ReturnListOfMinimumStockDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                          ByVal inventoryID As Integer, ByVal viewDate As Date, _
                                                          ByVal isListMaterialFromMonthlyStock As Boolean, _
                                                          ByVal orderingType As Integer, ByVal orderGroup As Integer, _
                                                          ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                          ByVal lessThanAmountType As ReturnLessThanMinimumStockType, _
                                                          ByVal staffID As Integer, _
                                                          ByRef minimumStockList As List(Of MaterialForDisplayMinimumStock_Data), _
                                                          ByRef resultText As String) As Boolean
        Dim minimumStock As Decimal
        Dim currentStock As Decimal
        Dim dtMaterialUnit As DataTable
        Dim dtMinimumStockResult As DataTable

        Dim i As Integer
        Dim unitLargeRatio As Decimal
        Dim unitSmallRatio As Decimal
        Dim unitLargeName As String
        Dim rowsFound() As DataRow

        ' The list is created before the Try, so on failure the caller gets whatever entries were
        ' added before the exception.
        minimumStockList = New List(Of MaterialForDisplayMinimumStock_Data)

        Try
            dtMaterialUnit = New DataTable
            dtMinimumStockResult = StockcardSQL.ListMinimumStockMaterial(dbUtil, docConn, _
                                                                   isListMaterialFromMonthlyStock, _
                                                                   inventoryID, 1, staffID, _
                                                                   orderingType, orderGroup, _
                                                                   orderDept, orderMaterial, viewDate, _
                                                                   False, lessThanAmountType, dtMaterialUnit)

            For i = 0 To dtMinimumStockResult.Rows.Count - 1
                ' The first unit row for the material supplies both ratios and the large unit
                ' name. With no unit row, both ratios are 1 and the name is empty.
                rowsFound = dtMaterialUnit.Select("MaterialID = " & dtMinimumStockResult.Rows(i).Item("MaterialID"))
                If rowsFound.Length <> 0 Then
                    unitSmallRatio = rowsFound(0).Item("UnitSmallRatio")
                    unitLargeRatio = rowsFound(0).Item("UnitLargeRatio")
                    unitLargeName = rowsFound(0).Item("UnitLargeName")
                Else
                    unitSmallRatio = 1
                    unitLargeRatio = 1
                    unitLargeName = ""
                End If

                ' A zero small ratio becomes 1, so the division below never divides by zero.
                If unitSmallRatio = 0 Then
                    unitSmallRatio = 1
                End If

                ' Converted = amount × large ratio ÷ small ratio. For example, 60 with a large
                ' ratio of 1 and a small ratio of 12 gives 5.
                minimumStock = dtMinimumStockResult.Rows(i).Item("MinimumStock") * unitLargeRatio / unitSmallRatio
                currentStock = dtMinimumStockResult.Rows(i).Item("CurrentAmount") * unitLargeRatio / unitSmallRatio

                minimumStockList.Add(MaterialForDisplayMinimumStock_Data.NewMaterialDataForDisplayMinimumStock( _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialGroupID"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialGroupCode"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialGroupName"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialDeptID"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialDeptCode"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialDeptName"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialID"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialCode"), _
                                                                  dtMinimumStockResult.Rows(i).Item("MaterialName"), _
                                                                  unitLargeName, unitLargeRatio, unitSmallRatio, _
                                                                  dtMinimumStockResult.Rows(i).Item("MinimumStock"), _
                                                                  dtMinimumStockResult.Rows(i).Item("CurrentAmount"), _
                                                                  minimumStock, currentStock))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Appends one card line. DocumentNumber, MovementAmount and CurrentAmount hold small-unit
    ''' texts, and the Display_ fields hold the same figures in the display unit.
    ''' </summary>
    Private Shared Sub InsertDataIntoStockCardEachMaterialDataTable(ByRef dtStockEachMaterial As DataTable, _
                                                                    ByVal documentNumber As String, _
                                                                    ByVal movementAmount As String, _
                                                                    ByVal currentAmount As String, _
                                                                    ByVal unitName As String, _
                                                                    ByVal docAmount As Decimal, _
                                                                    ByVal docTypeID As Integer, ByVal docTypeName As String, _
                                                                    ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeGroupID As Integer, _
                                                                    ByVal docDate As Date, ByVal isReceipt As Integer, _
                                                                    ByVal lineType As Integer, _
                                                                    ByVal displayMovementAmount As String, _
                                                                    ByVal displayCurrentAmount As String, _
                                                                    ByVal displayUnitName As String, ByVal displayDocAmount As Decimal)
        Dim rInsert As DataRow

        rInsert = dtStockEachMaterial.NewRow
        rInsert.Item("DocumentNumber") = documentNumber
        rInsert.Item("MovementAmount") = movementAmount
        rInsert.Item("CurrentAmount") = currentAmount
        rInsert.Item("UnitName") = unitName
        rInsert.Item("DocumentAmount") = docAmount
        rInsert.Item("DocumentTypeID") = docTypeID
        rInsert.Item("DocumentTypeName") = docTypeName
        rInsert.Item("DocumentID") = docID
        rInsert.Item("ShopID") = docShopID
        rInsert.Item("DocumentTypeGroupID") = docTypeGroupID
        rInsert.Item("DocumentDate") = docDate
        rInsert.Item("IsReceipt") = isReceipt
        rInsert.Item("LineType") = lineType
        rInsert.Item("Display_MovementAmount") = displayMovementAmount
        rInsert.Item("Display_CurrentAmount") = displayCurrentAmount
        rInsert.Item("Display_UnitName") = displayUnitName
        rInsert.Item("Display_DocumentAmount") = displayDocAmount
        dtStockEachMaterial.Rows.Add(rInsert)
    End Sub
    ''' <summary>
    ''' Schema of one material's card. It holds each figure twice: in the small unit, and in the
    ''' Display_ columns divided by the unit ratio.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardEachMaterialAmount() As DataTable
        Dim dtStockData As New DataTable

        dtStockData.Columns.Add("DocumentNumber", Type.GetType("System.String"))
        dtStockData.Columns.Add("DocumentTypeName", Type.GetType("System.String"))
        dtStockData.Columns.Add("MovementAmount", Type.GetType("System.String"))
        dtStockData.Columns.Add("CurrentAmount", Type.GetType("System.String"))
        dtStockData.Columns.Add("UnitName", Type.GetType("System.String"))
        dtStockData.Columns.Add("DocumentAmount", Type.GetType("System.Decimal"))
        dtStockData.Columns.Add("DocumentTypeID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("DocumentID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("ShopID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("DocumentTypeGroupID", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("DocumentDate", Type.GetType("System.DateTime"))
        dtStockData.Columns.Add("IsReceipt", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("LineType", Type.GetType("System.Int32"))
        dtStockData.Columns.Add("Display_MovementAmount", Type.GetType("System.String"))
        dtStockData.Columns.Add("Display_CurrentAmount", Type.GetType("System.String"))
        dtStockData.Columns.Add("Display_DocumentAmount", Type.GetType("System.Decimal"))
        dtStockData.Columns.Add("Display_UnitName", Type.GetType("System.String"))
        Return dtStockData
    End Function

    ''' <summary>
    ''' Passes language id 2 to the full overload.
    ''' </summary>
    Public Shared Function CreateStockCardEachMaterailForBackOffice(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                                    ByVal groupOfInvID As String, _
                                                                    ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                                    ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                                    ByVal materialID As Integer, ByVal numberDecimalInFormat As Integer, _
                                                                    ByVal reportID As String, ByRef dtStockcardData As DataTable, ByRef resultText As String) As Boolean


        Return CreateStockCardEachMaterailForBackOffice(dbUtil, docConn, groupOfInvID, _
                                                        dayFrom, monthFrom, yearFrom, dayTo, monthTo, yearTo, materialID, _
                                                        numberDecimalInFormat, _
                                                        2, reportID, dtStockcardData, resultText)
    End Function

    ''' <summary>
    ''' Back-office entry for one material's card. It never expands sale receipts, because the
    ''' overload it calls passes False. Any exception, from the dates or from the card builder
    ''' (which has no Try of its own), returns False with the exception text.
    ''' </summary>
    Public Shared Function CreateStockCardEachMaterailForBackOffice(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                                    ByVal groupOfInvID As String, _
                                                                    ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                                    ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                                    ByVal materialID As Integer, ByVal numberDecimalInFormat As Integer, _
                                                                    ByVal langID As Integer, _
                                                                    ByVal reportID As String, ByRef dtStockcardData As DataTable, ByRef resultText As String) As Boolean
        Dim dateFrom As Date
        Dim dateTo As Date

        Try
            dateFrom = New Date(yearFrom, monthFrom, dayFrom)
            dateTo = New Date(yearTo, monthTo, dayTo)

            ' Passes 1 as displayYear.
            dtStockcardData = StockcardViewDetailEachMaterial(dbUtil, docConn, groupOfInvID, dateFrom, dateTo, materialID, _
                                                              langID, _
                                                              1, _
                                                              numberDecimalInFormat, _
                                                              reportID)

        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Calls the full overload without receipt expansion.
    ''' </summary>
    Public Shared Function StockcardViewDetailEachMaterial(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                      ByVal groupOfInvID As String, _
                                                      ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                      ByVal materialID As Integer, _
                                                      ByVal langID As Integer, _
                                                      ByVal displayYear As Integer, _
                                                      ByVal numberDecimalInFormat As Integer, _
                                                      ByVal reportID As String) As DataTable
        Return StockcardViewDetailEachMaterial(dbUtil, docConn, groupOfInvID, dateFrom, dateTo, materialID, _
                                               False, _
                                               langID, _
                                               displayYear, _
                                               numberDecimalInFormat, _
                                               reportID)
    End Function
    ''' <summary>
    ''' Builds one material's card: an opening line, then one line per movement document with the
    ''' running balance. When displayReceiptNoForSaleDocument is True, each sale or void document is
    ''' replaced by one line per receipt. Raw fields stay in small units and Display_ fields are
    ''' divided by the unit ratio. There is no error handling, so exceptions reach the caller.
    ''' </summary>
    Public Shared Function StockcardViewDetailEachMaterial(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                      ByVal groupOfInvID As String, _
                                                      ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                      ByVal materialID As Integer, _
                                                      ByVal displayReceiptNoForSaleDocument As Boolean, _
                                                      ByVal langID As Integer, _
                                                      ByVal displayYear As Integer, _
                                                      ByVal numberDecimalInFormat As Integer, _
                                                      ByVal reportID As String) As DataTable
        Dim dtStockCard As DataTable
        Dim i As Integer
        Dim amountLeft As Decimal
        Dim displayDocAmount As Decimal
        Dim unitRatio As Decimal
        Dim initAmount As Decimal
        Dim displayFormat As String
        Dim displayTEMPLATECODE As Boolean

        Dim includeInOnHand As Boolean

        Dim displayMovementType As String
        Dim displayDocHeader As String
        Dim movementAmount As String
        Dim onHandAmount As String
        Dim displayMovementAmount As String
        Dim displayCurrentAmount As String

        Dim movementDate As Date
        Dim dtMovement As DataTable
        Dim dtInitData As DataTable
        Dim smallUnitName As String
        Dim largeUnitName As String
        Dim dtMaterialUnit As DataTable
        Dim dtUnitSmall As DataTable
        Dim dtSaleReceipt As DataTable


        ' Both settings are read before any line is built. The year setting goes into
        ' GlobalVariable for GetDocumentHeader.
        displayTEMPLATECODE = StockcardSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)
        GlobalVariable.DocYearSettingType = StockcardSQL.GetDocumentYearSetting(dbUtil, docConn)
        dtSaleReceipt = New DataTable
        ' Receipts are read only when they will be used; otherwise dtSaleReceipt stays an empty
        ' table.
        If displayReceiptNoForSaleDocument = True Then
            Call StockcardSQL.ListReceiptDetailFromSaleDocument(dbUtil, docConn, _
                                                  groupOfInvID, _
                                                  dateFrom, dateTo, _
                                                  materialID, _
                                                  reportID, StockcardSQL.GetFrontSystemType(dbUtil, docConn), False, dtSaleReceipt)
        End If
        ' The movement rows are read for this material alone, so the loop below needs no cursor.
        dtMovement = StockcardSQL.StockcardForEachMaterial(dbUtil, docConn, groupOfInvID, dateFrom, dateTo, materialID, langID, reportID)
        dtInitData = StockcardSQL.InitStockForEachProduct(dbUtil, docConn, groupOfInvID, dateFrom, materialID, langID)
        dtMaterialUnit = StockcardSQL.GetMaterialUnitForStockCard(dbUtil, docConn, materialID)

        ' An empty name is used when the material has no movements and no small-unit detail.
        If dtMovement.Rows.Count = 0 Then
            dtUnitSmall = StockcardSQL.GetMaterialUnitSmallDetail(dbUtil, docConn, materialID)
            If dtUnitSmall.Rows.Count <> 0 Then
                smallUnitName = dtUnitSmall.Rows(0).Item("UnitSmallName")
            Else
                smallUnitName = ""
            End If
        Else
            ' largeUnitName below holds the large unit's name used in the Display_ columns. With no
            ' movements, the small unit's name comes from the small unit detail instead.
            smallUnitName = dtMovement.Rows(0).Item("UnitSmallName")
        End If
        ' With no unit row, the ratio is 1 and the large unit name is the small one. A zero ratio
        ' is also replaced by 1.
        If dtMaterialUnit.Rows.Count = 0 Then
            unitRatio = 1
            largeUnitName = smallUnitName
        Else
            unitRatio = dtMaterialUnit.Rows(0).Item("UnitSmallRatio")
            If unitRatio = 0 Then
                unitRatio = 1
            End If
            largeUnitName = dtMaterialUnit.Rows(0).Item("UnitLargeName")
        End If

        ' Here numberDecimalInFormat 0 gives "#,##0" with no decimal point, and 2 gives
        ' "#,##0.##".
        displayFormat = StockcardSQL.GetMaterialQtyFormat(dbUtil, docConn)
        If displayFormat = "" Then
            If numberDecimalInFormat > 0 Then
                displayFormat = "#,##0."
                For i = 0 To numberDecimalInFormat - 1
                    displayFormat = displayFormat & "#"
                Next
            Else
                displayFormat = "#,##0"
            End If
        End If

        dtStockCard = CreateDataTableForStockCardEachMaterialAmount()

        amountLeft = 0
        ' A missing or DBNull opening counts as 0.
        If dtInitData.Rows.Count <> 0 Then
            If Not IsDBNull(dtInitData.Rows(0).Item("InitAmount")) Then
                initAmount = dtInitData.Rows(0).Item("InitAmount")
            Else
                initAmount = 0
            End If
        Else
            initAmount = 0
        End If

        ' The opening line shows the raw opening in both the movement and the on-hand texts. The
        ' Display_ fields show the same amount divided by the ratio: 120 with a ratio of 12 gives
        ' "10".
        displayMovementType = GlobalVariable.strText_EachMaterial_InitialAmount
        movementAmount = Format(initAmount, displayFormat)
        onHandAmount = Format(initAmount, displayFormat)
        displayDocAmount = initAmount / unitRatio
        displayMovementAmount = Format(initAmount / unitRatio, displayFormat)
        displayCurrentAmount = Format(initAmount / unitRatio, displayFormat)
        ' The opening line uses the transfer stock type (the month's opening document).
        ' Nothing passed for the Date parameter arrives as Date.MinValue, not DBNull.
        Call InsertDataIntoStockCardEachMaterialDataTable(dtStockCard, _
                                                          displayMovementType, _
                                                          movementAmount, _
                                                          onHandAmount, _
                                                          smallUnitName, _
                                                          initAmount, DOCUMENTTYPE_TRANSFERSTOCK, 0, 0, 0, 0, Nothing, 0, LINETYPE_INITAMOUNT, _
                                                          displayMovementAmount, displayCurrentAmount, largeUnitName, displayDocAmount)
        ' amountLeft was set to 0 just above, so it now equals the opening.
        amountLeft = amountLeft + initAmount

        ' Lines follow the order of dtMovement.
        For i = 0 To dtMovement.Rows.Count - 1
            movementDate = dtMovement.Rows(i).Item("DocumentDate")

            includeInOnHand = True
            ' Sale and void documents are shown with the fixed sale or void caption and no
            ' document number. Every other type gets a formatted number.
            Select Case dtMovement.Rows(i).Item("DocumentTypeID")
                Case DOCUMENTTYPE_SALE 'SaleDocGroupID Sale จาก dgStockMovementType
                    displayDocHeader = GlobalVariable.strText_EachMaterial_MovementFromSale
                    displayMovementType = ""
                    If displayReceiptNoForSaleDocument = True Then
                        ' When expanding, the receipts for that date and shop become the lines and
                        ' update amountLeft themselves. includeInOnHand False stops the document's
                        ' own StockAmount from being added as well. If no receipt matches, nothing
                        ' is added for that document.
                        Call InsertSaleRecieptNoInStockcardViewEachMaterial(dtMovement.Rows(i).Item("DocumentTypeID"), dtMovement.Rows(i).Item("DocumentTypeGroupID"), dtSaleReceipt, movementDate, displayFormat, smallUnitName, largeUnitName, unitRatio, amountLeft, dtStockCard, dtMovement.Rows(i).Item("ShopID"))
                        includeInOnHand = False
                    End If
                Case DOCUMENTTYPE_VOID 'VoidGroupID Void จาก dgStockMovementType
                    displayDocHeader = GlobalVariable.strText_EachMaterial_MovementFromVoid
                    displayMovementType = ""
                    If displayReceiptNoForSaleDocument = True Then
                        Call InsertSaleRecieptNoInStockcardViewEachMaterial(dtMovement.Rows(i).Item("DocumentTypeID"), dtMovement.Rows(i).Item("DocumentTypeGroupID"), dtSaleReceipt, movementDate, displayFormat, smallUnitName, largeUnitName, unitRatio, amountLeft, dtStockCard, dtMovement.Rows(i).Item("ShopID"))
                        includeInOnHand = False
                    End If
                Case Else
                    ' The document number is built with the year setting stored above, plus the
                    ' template code when that option is on.
                    displayMovementType = GetDocumentHeader(dtMovement.Rows(i).Item("DocumentTypeHeader"), dtMovement.Rows(i).Item("DocumentYear"), dtMovement.Rows(i).Item("DocumentMonth"), dtMovement.Rows(i).Item("DocumentNumber"), GlobalVariable.DocYearSettingType)
                    If displayTEMPLATECODE = True Then
                        If IsDBNull(dtMovement.Rows(i).Item("TemplateCode")) Then
                            ' "" replaces DBNull in the source row, so the template helper gets a
                            ' string.
                            dtMovement.Rows(i).Item("TemplateCode") = ""
                        End If
                        displayMovementType = SetTemplateCodeToDocumentNumber(displayMovementType, dtMovement.Rows(i).Item("TemplateCode"))
                    End If
                    If (Not IsDBNull(dtMovement.Rows(i).Item("DocumentTypeName"))) Then
                        displayDocHeader = dtMovement.Rows(i).Item("DocumentTypeName")
                    Else
                        displayDocHeader = ""
                    End If
            End Select

            If includeInOnHand = True Then
                ' Balances are kept in small units; only the Display_ texts and displayDocAmount are
                ' divided by the ratio. Example: opening 100 with ratio 12, then -30, gives a
                ' balance of 70 shown as "70" and, with two decimals, "5.83".
                amountLeft = amountLeft + dtMovement.Rows(i).Item("StockAmount")
                movementAmount = Format(dtMovement.Rows(i).Item("StockAmount"), displayFormat)
                onHandAmount = Format(amountLeft, displayFormat)
                displayDocAmount = dtMovement.Rows(i).Item("StockAmount") / unitRatio
                displayMovementAmount = Format(dtMovement.Rows(i).Item("StockAmount") / unitRatio, displayFormat)
                displayCurrentAmount = Format(amountLeft / unitRatio, displayFormat)
                Call InsertDataIntoStockCardEachMaterialDataTable(dtStockCard, _
                                                                 displayMovementType, _
                                                                 movementAmount, _
                                                                 onHandAmount, _
                                                                 smallUnitName, _
                                                                 dtMovement.Rows(i).Item("StockAmount"), _
                                                                 dtMovement.Rows(i).Item("DocumentTypeID"), displayDocHeader, _
                                                                 dtMovement.Rows(i).Item("DocumentID"), _
                                                                 dtMovement.Rows(i).Item("ShopID"), dtMovement.Rows(i).Item("DocumentTypeGroupID"), movementDate, 0, LINETYPE_MOVEMENTAMOUNT, _
                                                                 displayMovementAmount, displayCurrentAmount, largeUnitName, displayDocAmount)
            End If
        Next
        Return dtStockCard
    End Function

    ''' <summary>
    ''' Adds one line for each receipt of docDate found in dtSaleReceipt, for a sale (20) or void
    ''' (21) document. Any other type adds nothing. currentAmount is the caller's running balance in
    ''' small units and is updated line by line. Given a shopID, only that shop's receipts are taken.
    ''' </summary>
    Public Shared Sub InsertSaleRecieptNoInStockcardViewEachMaterial(ByVal documentTypeID As Integer, ByVal documentTypeGroupID As Integer, _
                                                                             ByVal dtSaleReceipt As DataTable, _
                                                                             ByVal docDate As Date, _
                                                                             ByVal displayFormat As String, _
                                                                             ByVal materialUnitName As String, _
                                                                             ByVal materialDisplayUnitName As String, _
                                                                             ByVal materialUnitSmallRatio As Decimal, _
                                                                             ByRef currentAmount As Decimal, _
                                                                             ByRef dtStockData As DataTable, _
                                                                             Optional ByVal shopID As Integer = -1)
        Dim quantity As Decimal
        Dim changeSignOfAmount As Decimal
        Dim i As Integer
        Dim cultureInfo As Globalization.CultureInfo
        Dim viewYear As Integer
        Dim rowsFound() As DataRow
        Dim currentAmountText As String
        Dim displayCurrentAmount As String
        Dim displayMovementAmount As String
        Dim displayQuantityAmount As String
        Dim displayDocAmount As Decimal
        Dim displayDocHeader As String
        Dim selectCriteria As String

        ' Sale receipts are negated and void receipts keep their sign. Void receipts are further
        ' limited to TransactionStatusID 8.
        Select Case documentTypeID
            Case DOCUMENTTYPE_SALE 'SaleDocGroupID Sale จาก dgStockMovementType
                changeSignOfAmount = -1
                displayDocHeader = GlobalVariable.strText_EachMaterial_MovementFromSale
                ' A single space keeps the criteria well formed when it is appended below.
                selectCriteria = " "
            Case DOCUMENTTYPE_VOID 'VoidGroupID Void จาก dgStockMovementType
                changeSignOfAmount = 1
                displayDocHeader = GlobalVariable.strText_EachMaterial_MovementFromVoid
                selectCriteria = " AND TransactionStatusID = " & 8 & " "
            Case Else
                Exit Sub
        End Select

        cultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' The year is formatted with the invariant culture, so it is the Gregorian year even when
        ' the thread culture uses another calendar, such as the Thai Buddhist one. The string
        ' converts implicitly to Integer.
        viewYear = docDate.ToString("yyyy", cultureInfo)
        ' For day d of month m in year y, the filter reads "YearSaleDate = y AND MonthSaleDate = m
        ' AND DaySaleDate = d", followed by the type-specific part.
        selectCriteria = "YearSaleDate = " & viewYear & " AND MonthSaleDate = " & Month(docDate) & " AND DaySaleDate = " & Day(docDate) & selectCriteria
        ' A shop's sale or void document takes that shop's receipts only.
        If shopID <> -1 Then selectCriteria = selectCriteria & " AND ShopID = " & shopID
        rowsFound = dtSaleReceipt.Select(selectCriteria)

        For i = 0 To rowsFound.Length - 1
            ' DBNull headers become "" in the source row before the number is built.
            If IsDBNull(rowsFound(i).Item("DocumentTypeHeader")) Then
                rowsFound(i).Item("DocumentTypeHeader") = ""
            End If

            ' selectCriteria is reused here to hold the receipt number that is shown as the line's
            ' DocumentNumber.
            selectCriteria = GetReceiptHeader(rowsFound(i).Item("DocumentTypeHeader"), rowsFound(i).Item("ReceiptYear"), rowsFound(i).Item("ReceiptMonth"), rowsFound(i).Item("ReceiptID"))
            ' For example, a sale receipt with UseAmount 3 gives -3, taking a running balance of
            ' 70 to 67.
            quantity = changeSignOfAmount * rowsFound(i).Item("UseAmount")
            currentAmount = currentAmount + quantity

            displayMovementAmount = Format(quantity, displayFormat)
            currentAmountText = Format(currentAmount, displayFormat)
            ' displayDocAmount is the quantity in the large unit and goes into Display_DocumentAmount.
            ' Example: 3 small units with ratio 12 gives 0.25.
            displayDocAmount = quantity / materialUnitSmallRatio
            displayQuantityAmount = Format(quantity / materialUnitSmallRatio, displayFormat)
            displayCurrentAmount = Format(currentAmount / materialUnitSmallRatio, displayFormat)

            ' The receipt's TransactionID goes into DocumentID and its ComputerID into ShopID, and
            ' IsReceipt is 1.
            Call InsertDataIntoStockCardEachMaterialDataTable(dtStockData, _
                                                                 selectCriteria, _
                                                                 displayMovementAmount, _
                                                                 currentAmountText, _
                                                                 materialUnitName, _
                                                                 quantity, _
                                                                 documentTypeID, displayDocHeader, _
                                                                 rowsFound(i).Item("TransactionID"), _
                                                                 rowsFound(i).Item("ComputerID"), documentTypeGroupID, docDate, 1, LINETYPE_MOVEMENTAMOUNT, _
                                                                 displayQuantityAmount, displayCurrentAmount, _
                                                                 materialDisplayUnitName, displayDocAmount)
        Next
    End Sub

    ''' <summary>
    ''' Returns a material amount as text across its units; 27 small units with a 12-to-1 box unit
    ''' become "2 Box 3 Piece". It reads all unit ratios and converts the absolute amount greedily,
    ''' in the order the rows arrive. Any rest goes in the small unit, and negative amounts get a
    ''' "-" prefix.
    ''' </summary>
    Public Shared Function MaterialAmountInProperUnit(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                      ByVal materialID As Integer, ByVal materialSmallAmount As Decimal) As String
        Dim dtResult As DataTable
        Dim remainingAmount As Decimal
        Dim i As Integer
        Dim unitRatio As Decimal
        Dim amountInUnitText As String
        Dim smallUnitName As String
        Dim numberOfUnit As Decimal

        dtResult = StockcardSQL.GetAllMaterialUnitRatioForMaterial(dbUtil, docConn, materialID)
        ' With no unit rows or a zero amount, it returns the amount with the small unit name,
        ' formatted "#,##0.##".
        If dtResult.Rows.Count = 0 Or materialSmallAmount = 0 Then
            dtResult = StockcardSQL.GetMaterialUnitSmallDetail(dbUtil, docConn, materialID)
            If dtResult.Rows.Count = 0 Then
                smallUnitName = ""
            Else
                smallUnitName = dtResult.Rows(0).Item("UnitSmallName")
            End If

            Return Format(materialSmallAmount, "#,##0.##") & " " & smallUnitName
        End If

        smallUnitName = dtResult.Rows(0).Item("UnitSmallName")

        If materialSmallAmount < 0 Then
            remainingAmount = materialSmallAmount * -1
        Else
            remainingAmount = materialSmallAmount
        End If
        amountInUnitText = ""
        For i = 0 To dtResult.Rows.Count - 1
            ' Ratio = small units per large unit; UnitSmallRatio 12 over UnitLargeRatio 1 is 12. A
            ' zero result is treated as 1.
            unitRatio = dtResult.Rows(i).Item("UnitSmallRatio") / dtResult.Rows(i).Item("UnitLargeRatio")

            If unitRatio = 0 Then
                unitRatio = 1
            End If

            ' A unit with a ratio other than 1 takes the whole count and leaves the remainder: 27
            ' at ratio 12 gives 2 with 3 left. A count of 0 adds no text. A ratio-1 unit takes all
            ' that remains.
            If unitRatio <> 1 Then
                numberOfUnit = Fix(remainingAmount / unitRatio)
                remainingAmount = remainingAmount Mod unitRatio
                If numberOfUnit > 0 Then
                    amountInUnitText = amountInUnitText & Format(numberOfUnit, "#,##0.##") & " " & dtResult.Rows(i).Item("UnitLargeName") & " "
                End If
            Else
                amountInUnitText = amountInUnitText & Format(remainingAmount, "#,##0.##") & " " & dtResult.Rows(i).Item("UnitLargeName") & " "
                remainingAmount = 0
            End If
            ' Once nothing is left the text is complete; exactly 24 at ratio 12 returns "2 Box".
            If remainingAmount = 0 Then
                If materialSmallAmount <= 0 Then
                    amountInUnitText = "-" & amountInUnitText
                End If
                Return Trim(amountInUnitText)
            End If
        Next
        ' Whatever the unit rows could not take is shown in the small unit.
        If remainingAmount <> 0 Then
            amountInUnitText = amountInUnitText & Format(remainingAmount, "#,##0.##") & " " & smallUnitName
        End If

        ' Zero was returned earlier, so only negative amounts get the minus sign here.
        If materialSmallAmount <= 0 Then
            amountInUnitText = "-" & amountInUnitText
        End If

        Return Trim(amountInUnitText)
    End Function

#Region "Function For Stock Count Material"
    ''' <summary>
    ''' Builds the simpler layout for stock count grids: the opening (named "Begining"), one column
    ''' per movement group, one per sale group, and Summary. Captions come from GlobalVariable only.
    ''' There are no Ending, ActualUse, unmapped or Doro-form columns, so StockCountDetail finds
    ''' those positions as -1.
    ''' </summary>
    Public Shared Function StockCountColumn(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection) As DataTable
        Dim dtStockcardColumn_Result As DataTable

        Dim dtDocGroup As DataTable = StockcardSQL.ListDocumentTypeGroup(dbUtil, docConn, False)
        Dim dtSaleDocGroup As DataTable = StockcardSQL.ListSaleDocumentTypeGroup(dbUtil, docConn)
        Dim i As Integer
        Dim groupHeader As String
        Dim groupName As String
        Dim columnName As String

        dtStockcardColumn_Result = CreateDataTableForStockCardColumn()

        'Create Initial Amount Column Data.
        Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                           0, _
                                           GlobalVariable.strText_StockCard_InitialAmount, _
                                           GlobalVariable.strText_StockCard_InitialAmount, _
                                           "Begining", _
                                           "Begining", _
                                           0, _
                                           COLUMNTYPE_INITAMOUNT)
        'End of Create Initial Amount Column Data.

        'Create StockPosting Movement Column Data.
        For i = 0 To dtDocGroup.Rows.Count - 1
            If Not IsDBNull(dtDocGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = dtDocGroup.Rows(i).Item("GroupHeader")
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtDocGroup.Rows(i).Item("GroupName")) Then
                groupName = dtDocGroup.Rows(i).Item("GroupName")
            Else
                groupName = ""
            End If
            ' Uses the same "StockColumn" plus group id naming as StockCardViewColumn, so both
            ' layouts name group columns alike.
            columnName = "StockColumn" & dtDocGroup.Rows(i).Item("DocumentTypeGroupID")
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               dtDocGroup.Rows(i).Item("DocumentTypeGroupID"), _
                                               groupHeader, _
                                               groupName, _
                                               groupHeader, _
                                               columnName, _
                                               dtDocGroup.Rows(i).Item("Ordering"), _
                                               COLUMNTYPE_STOCKMOVEMENT)
        Next
        'End of Create StockPosting Movement Column Data.

        'Create Sale Column Data.
        For i = 0 To dtSaleDocGroup.Rows.Count - 1
            If Not IsDBNull(dtSaleDocGroup.Rows(i).Item("GroupHeader")) Then
                groupHeader = dtSaleDocGroup.Rows(i).Item("GroupHeader")
            Else
                groupHeader = ""
            End If
            If Not IsDBNull(dtSaleDocGroup.Rows(i).Item("GroupName")) Then
                groupName = dtSaleDocGroup.Rows(i).Item("GroupName")
            Else
                groupName = ""
            End If
            ' Sale columns again form one contiguous run after the movement columns.
            columnName = "StockColumn" & dtSaleDocGroup.Rows(i).Item("DocumentTypeGroupID")
            Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                               dtSaleDocGroup.Rows(i).Item("DocumentTypeGroupID"), _
                                               groupHeader, _
                                               groupName, _
                                               groupHeader, _
                                               columnName, _
                                               dtSaleDocGroup.Rows(i).Item("Ordering"), _
                                               COLUMNTYPE_SALEMOVEMENT)
        Next
        'End of Create Sale Column Data.

        'Create Summary Column Data.
        Call InsertDataIntoStockCardColumn(dtStockcardColumn_Result, _
                                           0, _
                                           GlobalVariable.strText_StockCard_AmountLeft, _
                                           GlobalVariable.strText_StockCard_AmountLeft, _
                                           "Summary", _
                                           "Summary", _
                                           0, _
                                           COLUMNTYPE_SUMMARYAMOUNT)
        'End of Create Summary Column Data.

        Return dtStockcardColumn_Result
    End Function
    ''' <summary>
    ''' Daily count without a current document: passes 0 for its id and shop.
    ''' </summary>
    Public Shared Function DailyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal invID As Integer, _
                                               ByVal stockDate As Date, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String) As DataTable
        Return DailyStockCountViewDetail(dbUtil, docConn, dtStockcardColumn, _
                                         invID, _
                                         stockDate, _
                                         0, 0, _
                                         orderingType, orderGroup, orderDept, orderMaterial, _
                                         reportID)
    End Function
    ''' <summary>
    ''' A daily count covers one day, so stockDate is passed as both ends of the range.
    ''' </summary>
    Public Shared Function DailyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                           ByVal dtStockcardColumn As DataTable, _
                                           ByVal invID As Integer, _
                                           ByVal stockDate As Date, _
                                           ByVal currentStockCountDocID As Integer, _
                                           ByVal currentStockCountDocShopID As Integer, _
                                           ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                           ByVal reportID As String) As DataTable
        Return StockCountDetail(dbUtil, docConn, dtStockcardColumn, _
                             StockCountType.DailyStock, 0, _
                             currentStockCountDocID, currentStockCountDocShopID, _
                             invID, stockDate, stockDate, orderingType, orderGroup, orderDept, orderMaterial, reportID)
    End Function
    ''' <summary>
    ''' Weekly count without a current document: passes 0 for its id and shop.
    ''' </summary>
    Public Shared Function WeeklyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal invID As Integer, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String) As DataTable
        Return WeeklyStockCountViewDetail(dbUtil, docConn, dtStockcardColumn, _
                                          invID, _
                                          dateFrom, dateTo, _
                                          0, 0, _
                                          orderingType, orderGroup, orderDept, orderMaterial, _
                                          reportID)
    End Function
    ''' <summary>
    ''' Weekly count over dateFrom to dateTo, passing the current count document's id and shop on to
    ''' the temporary table.
    ''' </summary>
    Public Shared Function WeeklyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                           ByVal dtStockcardColumn As DataTable, _
                                           ByVal invID As Integer, _
                                           ByVal dateFrom As Date, ByVal dateTo As Date, _
                                           ByVal currentStockCountDocID As Integer, _
                                           ByVal currentStockCountDocShopID As Integer, _
                                           ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                           ByVal reportID As String) As DataTable
        Return StockCountDetail(dbUtil, docConn, dtStockcardColumn, _
                                 StockCountType.WeeklyStock, 0, _
                                 currentStockCountDocID, currentStockCountDocShopID, _
                                 invID, dateFrom, dateTo, orderingType, orderGroup, orderDept, orderMaterial, reportID)
    End Function
    ''' <summary>
    ''' Monthly count without a current document: passes 0 for its id and shop.
    ''' </summary>
    Public Shared Function MonthlyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                   ByVal dtStockcardColumn As DataTable, _
                                                   ByVal invID As Integer, _
                                                   ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                   ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                   ByVal reportID As String) As DataTable
        Return MonthlyStockCountViewDetail(dbUtil, docConn, dtStockcardColumn, _
                                              invID, dateFrom, dateTo, 0, 0, _
                                              orderingType, orderGroup, orderDept, orderMaterial, reportID)
    End Function
    ''' <summary>
    ''' Monthly count, passing the current count document's id and shop on to the temporary table.
    ''' </summary>
    Public Shared Function MonthlyStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                               ByVal dtStockcardColumn As DataTable, _
                                               ByVal invID As Integer, _
                                               ByVal dateFrom As Date, ByVal dateTo As Date, _
                                               ByVal currentStockCountDocID As Integer, _
                                               ByVal currentStockCountDocShopID As Integer, _
                                               ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                               ByVal reportID As String) As DataTable
        Return StockCountDetail(dbUtil, docConn, dtStockcardColumn, _
                                 StockCountType.MonthlyStock, 0, _
                                 currentStockCountDocID, currentStockCountDocShopID, _
                                 invID, dateFrom, dateTo, orderingType, orderGroup, orderDept, orderMaterial, reportID)

    End Function
    ''' <summary>
    ''' Other count types without a current document: passes 0 for its id and shop.
    ''' </summary>
    Public Shared Function OtherStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                             ByVal dtStockcardColumn As DataTable, _
                                             ByVal invID As Integer, _
                                             ByVal dateFrom As Date, ByVal dateTo As Date, _
                                             ByVal stockCountTypeID As Integer, _
                                             ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                             ByVal reportID As String) As DataTable
        Return OtherStockCountViewDetail(dbUtil, docConn, dtStockcardColumn, _
                                         invID, dateFrom, dateTo, stockCountTypeID, _
                                         0, 0, _
                                         orderingType, orderGroup, orderDept, orderMaterial, _
                                         reportID)
    End Function
    ''' <summary>
    ''' Count of a caller-chosen stockCountTypeID, listed through LISTMATERIAL_STOCKCOUNTTABLE.
    ''' </summary>
    Public Shared Function OtherStockCountViewDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                             ByVal dtStockcardColumn As DataTable, _
                                             ByVal invID As Integer, _
                                             ByVal dateFrom As Date, ByVal dateTo As Date, _
                                             ByVal stockCountTypeID As Integer, _
                                             ByVal currentStockCountDocID As Integer, _
                                             ByVal currentStockCountDocShopID As Integer, _
                                             ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                             ByVal reportID As String) As DataTable
        Return StockCountDetail(dbUtil, docConn, dtStockcardColumn, _
                                 StockCountType.StockCount, stockCountTypeID, _
                                 currentStockCountDocID, currentStockCountDocShopID, _
                                 invID, dateFrom, dateTo, orderingType, orderGroup, orderDept, orderMaterial, reportID)
    End Function
    ''' <summary>
    ''' Builds the stock count grid: one row per material with raw small-unit numbers for the
    ''' opening, each movement group, each sale group, Summary and the unmapped amount. Each row
    ''' also carries unit ids and ratios for later conversion. There are no header rows, no display
    ''' formatting and no error handling, so exceptions reach the caller.
    ''' </summary>
    Private Shared Function StockCountDetail(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                  ByVal dtStockcardColumn As DataTable, _
                                                  ByVal viewType As StockCountType, ByVal stockCountTypeID As Integer, _
                                                  ByVal currentStockCountDocID As Integer, ByVal currentStockCountDocShopID As Integer, _
                                                  ByVal invID As Integer, _
                                                  ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                  ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                  ByVal reportID As String) As DataTable
        Dim colInitAmount As Integer
        Dim colStartMovementAmount As Integer
        Dim colEndingAmount As Integer
        Dim colSaleAmount As Integer
        Dim colSummaryAmount As Integer
        Dim colActualUse As Integer
        Dim colUnknownMapping As Integer

        Dim i As Integer
        Dim j As Integer
        Dim movementRow As Integer
        Dim saleRow As Integer

        Dim initAmount As Decimal
        Dim amountLeft As Decimal
        Dim unitRatio As Decimal
        Dim movementAmount As Decimal
        Dim groupIndex As Integer
        Dim materialID As Integer
        Dim unitPosition As Integer
        Dim viewStockType As Integer

        Dim dtInitData As DataTable
        Dim dtMovement As DataTable
        Dim dtSale As DataTable
        Dim dtMaterialUnit As DataTable
        Dim dtResult As DataTable
        Dim rowInsert As DataRow
        Dim rowForUnknownMapping() As DataRow

        Dim selectStatement As String
        Select Case viewType
            Case StockCountType.DailyStock
                viewStockType = GlobalVariable.LISTMATERIAL_DAILYSTOCK
            Case StockCountType.WeeklyStock
                viewStockType = GlobalVariable.LISTMATERIAL_WEEKYSTOCK
            Case StockCountType.MonthlyStock
                viewStockType = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK
            Case Else
                viewStockType = GlobalVariable.LISTMATERIAL_STOCKCOUNTTABLE
        End Select

        Call StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, docConn, _
                                               VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, STOCKCARDFORM_DEFAULT, viewStockType, stockCountTypeID, _
                                               ViewStockCardType.Summary, invID, dateFrom, dateTo, _
                                               -1, -1, "", _
                                               currentStockCountDocID, currentStockCountDocShopID, _
                                               1, _
                                               reportID, False, _
                                               orderingType, orderGroup, orderDept, orderMaterial, "", False)
        dtInitData = StockcardSQL.StockcardInitAmount(dbUtil, docConn, reportID, False)
        dtMovement = StockcardSQL.StockcardMovementAmountDetail(dbUtil, docConn, ViewStockCardType.Summary, reportID, False)
        dtSale = StockcardSQL.StockcardSaleAmountDetail(dbUtil, docConn, ViewStockCardType.Summary, reportID, False)
        dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)
        StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

        movementRow = 0
        saleRow = 0
        ' Stock-count grid: the layout columns are Double and start at 0.
        dtResult = CreateDataTableForStockCardMaterialAmount(dtStockcardColumn, True, False)

        'document type column position.
        Call SetColumnPositionInStockCardColumnDataTable(dtStockcardColumn, colInitAmount, colStartMovementAmount, colEndingAmount, colSaleAmount, colSummaryAmount, colActualUse, colUnknownMapping)

        ' Same first-row-per-material walk as the display grids.
        For i = 0 To dtInitData.Rows.Count - 1 'List All Material
            While materialID = dtInitData.Rows(i).Item("MaterialID")
                i = i + 1
                If i >= dtInitData.Rows.Count Then
                    Exit For
                End If
            End While
            '-----------------------------------------------------------------
            '--------------------1 Row = 1 Material----------------------------
            '-----------------------------------------------------------------

            materialID = dtInitData.Rows(i).Item("MaterialID")
            ' The unit lookup only feeds the unit fields, because amounts stay in small units.
            unitPosition = -1
            unitRatio = 1
            For j = 0 To dtMaterialUnit.Rows.Count - 1
                If materialID = dtMaterialUnit.Rows(j).Item("MaterialID") Then
                    unitPosition = j
                    unitRatio = dtMaterialUnit.Rows(j).Item("UnitSmallRatio")
                    Exit For
                End If
            Next

            rowInsert = DataRowForMaterialDataIntoStockcardDataTable( _
                                    dtInitData.Rows(i).Item("MaterialGroupID"), _
                                    dtInitData.Rows(i).Item("MaterialGroupCode"), _
                                    dtInitData.Rows(i).Item("MaterialGroupName"), _
                                    dtInitData.Rows(i).Item("MaterialDeptID"), _
                                    dtInitData.Rows(i).Item("MaterialDeptCode"), _
                                    dtInitData.Rows(i).Item("MaterialDeptName"), _
                                    dtInitData.Rows(i).Item("MaterialID"), _
                                    dtInitData.Rows(i).Item("MaterialCode"), _
                                    dtInitData.Rows(i).Item("MaterialName"), _
                                    dtStockcardColumn, dtResult, True, False, 0, 0, 0)

            If Not IsDBNull(dtInitData.Rows(i).Item("InitAmount")) Then
                initAmount = dtInitData.Rows(i).Item("InitAmount")
            Else
                initAmount = 0
            End If

            '======================================================================================
            If colInitAmount <> -1 Then
                ' The raw opening is stored, neither divided nor formatted.
                rowInsert.Item(dtStockcardColumn.Rows(colInitAmount).Item("ColumnName")) = initAmount
            End If
            '======================================================================================

            'Insert Movement Amount and Sale Amount
            groupIndex = 0
            ' Summary starts from the opening here: 100 with +20 in movements and -30 in sales
            ' gives 90.
            amountLeft = initAmount
            For j = movementRow To dtMovement.Rows.Count - 1
                If dtMovement.Rows(j).Item("MaterialOrdering") < dtInitData.Rows(i).Item("MaterialOrdering") Then Continue For
                If dtMovement.Rows(j).Item("MaterialID") <> dtInitData.Rows(i).Item("MaterialID") Then
                    movementRow = j
                    Exit For
                End If

                If Not IsDBNull(dtMovement.Rows(j).Item("MovementAmount")) Then
                    movementAmount = dtMovement.Rows(j).Item("MovementAmount")
                Else
                    movementAmount = 0
                End If

                '======================================================================================
                If colStartMovementAmount <> -1 Then
                    ' Movement rows fill columns by position exactly as in the display grid, but
                    ' as numbers.
                    rowInsert.Item(dtStockcardColumn.Rows(colStartMovementAmount + groupIndex).Item("ColumnName")) = movementAmount
                End If
                '======================================================================================
                amountLeft = amountLeft + movementAmount
                groupIndex = groupIndex + 1
            Next

            groupIndex = 0
            For j = saleRow To dtSale.Rows.Count - 1
                If dtSale.Rows(j).Item("MaterialOrdering") < dtInitData.Rows(i).Item("MaterialOrdering") Then Continue For
                If dtSale.Rows(j).Item("MaterialID") <> dtInitData.Rows(i).Item("MaterialID") Then
                    saleRow = j
                    Exit For
                End If

                If Not IsDBNull(dtSale.Rows(j).Item("MovementAmount")) Then
                    movementAmount = dtSale.Rows(j).Item("MovementAmount")
                Else
                    movementAmount = 0
                End If

                '======================================================================================
                If colSaleAmount <> -1 Then
                    ' Sale rows likewise fill the sale run by position.
                    rowInsert.Item(dtStockcardColumn.Rows(colSaleAmount + groupIndex).Item("ColumnName")) = movementAmount
                End If
                '======================================================================================

                groupIndex = groupIndex + 1
                amountLeft = amountLeft + movementAmount
            Next

            If colSummaryAmount <> -1 Then
                rowInsert.Item(dtStockcardColumn.Rows(colSummaryAmount).Item("ColumnName")) = amountLeft
            End If
            '======================================================================================
            'Amount of document types that are not in any document type group.
            '======================================================================================
            If colUnknownMapping <> -1 Then
                ' The unmapped amount is looked up across the whole movement table, as in the
                ' display grid.
                selectStatement = "DocumentTypeGroupID = " & COLUMNTYPE_UNKNOWNMAPPING & " AND MaterialID = " & dtInitData.Rows(i).Item("MaterialID")
                rowForUnknownMapping = dtMovement.Select(selectStatement)
                If rowForUnknownMapping.Length > 0 Then
                    If Not IsDBNull(rowForUnknownMapping(0).Item("MovementAmount")) Then
                        movementAmount = rowForUnknownMapping(0).Item("MovementAmount")
                    Else
                        movementAmount = 0
                    End If
                    rowInsert.Item(dtStockcardColumn.Rows(colUnknownMapping).Item("ColumnName")) = movementAmount
                End If
            End If

            '======================================================================================
            If unitPosition = -1 Then
                rowInsert.Item("StockCountUnitName") = dtInitData.Rows(i).Item("UnitSmallName")
                rowInsert.Item("UnitSmallID") = dtInitData.Rows(i).Item("UnitSmallID")
                rowInsert.Item("UnitLargeID") = dtInitData.Rows(i).Item("UnitLargeID")
                rowInsert.Item("UnitLargeRatio") = dtInitData.Rows(i).Item("UnitLargeRatio")
                rowInsert.Item("UnitSmallRatio") = dtInitData.Rows(i).Item("UnitSmallRatio")
            Else
                rowInsert.Item("StockCountUnitName") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeName")
                rowInsert.Item("UnitSmallID") = dtMaterialUnit.Rows(unitPosition).Item("UnitSmallID")
                rowInsert.Item("UnitLargeID") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeID")
                rowInsert.Item("UnitLargeRatio") = dtMaterialUnit.Rows(unitPosition).Item("UnitLargeRatio")
                rowInsert.Item("UnitSmallRatio") = dtMaterialUnit.Rows(unitPosition).Item("UnitSmallRatio")
            End If
            ' AlreadyProcess starts at 0 for every row.
            rowInsert.Item("AlreadyProcess") = 0
            dtResult.Rows.Add(rowInsert)
        Next
        Return dtResult

    End Function
    ''' <summary>
    ''' Index-based wrapper around the DataRow version.
    ''' </summary>
    Public Shared Function ConvertMaterialAmountInStockCountToStockCountUnit(ByVal dtStockCount As DataTable, ByVal indexInDataTable As Integer, ByVal columnName As String) As Decimal
        Return ConvertMaterialAmountInStockCountDataRowToStockCountUnit(dtStockCount.Rows(indexInDataTable), columnName)
    End Function
    ''' <summary>
    ''' Converts one grid cell from small units to the counting unit: amount ÷ (UnitSmallRatio ÷
    ''' UnitLargeRatio), so 30 with ratios 12 and 1 gives 2.5. DBNull or non-numeric cells count as
    ''' 0 and a zero ratio becomes 1. Any exception returns 0.
    ''' </summary>
    Public Shared Function ConvertMaterialAmountInStockCountDataRowToStockCountUnit(ByVal rStockCount As DataRow, ByVal columnName As String) As Decimal
        Dim smallUnitAmount As Decimal
        Dim stockCountUnitRatio As Decimal
        Dim stockCountAmount As Decimal
        Try
            If Not IsDBNull(rStockCount.Item(columnName)) Then
                If IsNumeric(rStockCount.Item(columnName)) = False Then
                    smallUnitAmount = 0
                Else
                    smallUnitAmount = rStockCount.Item(columnName)
                End If
            Else
                smallUnitAmount = 0
            End If

            stockCountUnitRatio = rStockCount.Item("UnitSmallRatio") / rStockCount.Item("UnitLargeRatio")
            If stockCountUnitRatio = 0 Then
                stockCountUnitRatio = 1
            End If
            stockCountAmount = smallUnitAmount / stockCountUnitRatio
        Catch ex As Exception
            stockCountAmount = 0
        End Try

        Return stockCountAmount
    End Function
    ''' <summary>
    ''' Monthly form of the comparison between the stock in the database and a count document.
    ''' </summary>
    Public Shared Function CompareCurrentStockInDBAndStockCountForMonthlyStockDocument(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                                   ByVal stockCountDocID As Integer, ByVal stockCountDocShopID As Integer, _
                                                                   ByVal invID As Integer, _
                                                                   ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                                   ByVal reportID As String) As DataTable
        Return CompareCurrentStockInDBAndStockCountDocument(dbUtil, docConn, StockCountType.MonthlyStock, 0, stockCountDocID, stockCountDocShopID, invID, _
                                                             dateFrom, dateTo, reportID)
    End Function
    ''' <summary>
    ''' Compares each material's current stock with the amount stored in the count document and
    ''' marks rows that need updating. A row is flagged when it has no DocumentID, when its unit
    ''' matches none of the material's large units, or when the converted amounts differ. A flagged
    ''' row gets CurrentStockInDocument recalculated in the first unit row's large unit, UnitID set
    ''' to that unit, ProductAmount -1 if null, and UpdateInDB 1. Rows with a DocumentID but no
    ''' UnitID are left as they are.
    ''' </summary>
    Private Shared Function CompareCurrentStockInDBAndStockCountDocument(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                                   ByVal viewType As StockCountType, ByVal stockCountTypeID As Integer, _
                                                                   ByVal currentStockCountDocID As Integer, _
                                                                   ByVal currentStockCountDocShopID As Integer, _
                                                                   ByVal invID As Integer, _
                                                                   ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                                   ByVal reportID As String) As DataTable
        Dim dtResult As DataTable
        Dim dtMaterialUnit As DataTable

        Dim needUpdateInDB As Boolean
        Dim existingInDocument As Boolean
        Dim tmpSmallAmount As Decimal
        Dim tmpDocAmountInSmallUnit As Decimal
        Dim tmpDocCurrentStockInSmallUnit As Decimal
        Dim i As Integer
        Dim j As Integer
        Dim rowsFound() As DataRow
        Dim viewStockType As Integer

        Select Case viewType
            Case StockCountType.DailyStock
                viewStockType = GlobalVariable.LISTMATERIAL_DAILYSTOCK
            Case StockCountType.WeeklyStock
                viewStockType = GlobalVariable.LISTMATERIAL_WEEKYSTOCK
            Case StockCountType.MonthlyStock
                viewStockType = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK
            Case Else
                viewStockType = GlobalVariable.LISTMATERIAL_STOCKCOUNTTABLE
        End Select

        ' The temporary table is built so the unit rows and the comparison rows can be read; it is
        ' dropped right after.
        Call StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, docConn, _
                                        VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, STOCKCARDFORM_DEFAULT, viewStockType, stockCountTypeID, _
                                           ViewStockCardType.Summary, invID, dateFrom, dateTo, _
                                           -1, -1, "", _
                                           currentStockCountDocID, currentStockCountDocShopID, _
                                           1, _
                                           reportID, False, _
                                           1, 1, 1, 1, "", True)
        dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, reportID)
        dtResult = StockcardSQL.GetCurrentStockForCompareInStockCount(dbUtil, docConn, invID, dateFrom, dateTo, _
                                                                      currentStockCountDocID, currentStockCountDocShopID, 2, reportID)
        StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, reportID)

        For i = 0 To dtResult.Rows.Count - 1
            'Check for already in document have an amount in stock different from database.
            needUpdateInDB = False
            ' A DBNull current stock counts as 0.
            If Not IsDBNull(dtResult.Rows(i).Item("CurrentStockSmallAmount")) Then
                tmpSmallAmount = dtResult.Rows(i).Item("CurrentStockSmallAmount")
            Else
                tmpSmallAmount = 0
            End If
            ' A row without DocumentID is always flagged.
            If IsDBNull(dtResult.Rows(i).Item("DocumentID")) Then
                needUpdateInDB = True
            Else
                'need to adjust or set amount in Document to proper unit before go for compare.
                If Not IsDBNull(dtResult.Rows(i).Item("CurrentStockInDocument")) Then
                    tmpDocCurrentStockInSmallUnit = dtResult.Rows(i).Item("CurrentStockInDocument")
                Else
                    tmpDocCurrentStockInSmallUnit = 0
                End If
                rowsFound = dtMaterialUnit.Select("MaterialID = " & dtResult.Rows(i).Item("MaterialID"))
                existingInDocument = False
                ' With a UnitID, the document amount is converted to small units using the unit
                ' row whose large unit matches it.
                If Not IsDBNull(dtResult.Rows(i).Item("UnitID")) Then
                    For j = 0 To rowsFound.Length - 1
                        If rowsFound(j).Item("UnitLargeID") = dtResult.Rows(i).Item("UnitID") Then
                            If rowsFound(j).Item("UnitLargeRatio") = 0 Then
                                ' A zero large ratio is set to 1 in dtMaterialUnit itself, so
                                ' later lookups see 1 too.
                                rowsFound(j).Item("UnitLargeRatio") = 1
                            End If
                            ' Document amount in small units = amount × small ratio ÷ large ratio,
                            ' so 5 with ratios 12 and 1 gives 60.
                            tmpDocAmountInSmallUnit = (tmpDocCurrentStockInSmallUnit * rowsFound(j).Item("UnitSmallRatio")) / rowsFound(j).Item("UnitLargeRatio")
                            existingInDocument = True
                            Exit For
                        End If
                    Next
                    If existingInDocument = False Then
                        needUpdateInDB = True
                    Else
                        ' Equal amounts leave the row unflagged: 60 in the database against 60
                        ' from the document passes, while 48 would flag it.
                        If tmpSmallAmount <> tmpDocAmountInSmallUnit Then
                            needUpdateInDB = True
                        End If
                    End If
                Else
                    needUpdateInDB = False
                End If
            End If

            ' Flagged rows get the current stock converted into the document's unit.
            If needUpdateInDB = True Then
                rowsFound = dtMaterialUnit.Select("MaterialID = " & dtResult.Rows(i).Item("MaterialID"))
                If rowsFound.Length = 0 Then
                    ' With no unit row, the amount stays in small units and UnitID keeps its
                    ' value.
                    tmpDocCurrentStockInSmallUnit = tmpSmallAmount
                Else
                    If rowsFound(0).Item("UnitSmallRatio") = 0 Then
                        rowsFound(0).Item("UnitSmallRatio") = 1
                    End If
                    ' Current stock in the large unit = amount × large ratio ÷ small ratio, so 48
                    ' with ratios 12 and 1 gives 4. The small ratio is forced to 1 if it is zero.
                    tmpDocCurrentStockInSmallUnit = (tmpSmallAmount * rowsFound(0).Item("UnitLargeRatio")) / rowsFound(0).Item("UnitSmallRatio")
                    dtResult.Rows(i).Item("UnitID") = rowsFound(0).Item("UnitLargeID")
                End If
                dtResult.Rows(i).Item("CurrentStockInDocument") = tmpDocCurrentStockInSmallUnit
                If IsDBNull(dtResult.Rows(i).Item("ProductAmount")) Then
                    dtResult.Rows(i).Item("ProductAmount") = -1
                End If
                dtResult.Rows(i).Item("UpdateInDB") = 1
            End If
        Next

        Return dtResult
    End Function
    ''' <summary>
    ''' Splits a small-unit amount across the material's units, returning the unit ratio rows with
    ''' an added AmountInUnit column. With isConvertToAllUnit True, it breaks the amount greedily
    ''' into whole counts in row order. Otherwise it puts the whole amount, possibly fractional,
    ''' into the row whose UnitLargeID equals stockCountUnitLargeID, falling back to all units when
    ''' no row matches. The sign is applied to every filled amount.
    ''' </summary>
    Public Shared Function StockCountAmountInProperUnit(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                        ByVal materialID As Integer, ByVal materialSmallAmount As Decimal, _
                                                        ByVal stockCountUnitLargeID As Integer, _
                                                        ByVal isConvertToAllUnit As Boolean) As DataTable
        Dim dtResult As DataTable
        Dim remainingAmount As Decimal
        Dim i As Integer
        Dim unitRatio As Decimal
        Dim numberOfUnit As Decimal
        Dim numberSign As Integer
        Dim proceedConversion As Boolean

        dtResult = StockcardSQL.GetAllMaterialUnitRatioForMaterial(dbUtil, docConn, materialID)
        dtResult.Columns.Add("AmountInUnit", Type.GetType("System.Decimal"))
        ' With no unit rows, the empty table is returned with its AmountInUnit column added.
        If dtResult.Rows.Count = 0 Then
            Return dtResult
        End If
        ' Every row starts at 0, so rows that take nothing hold 0 rather than DBNull.
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("AmountInUnit") = 0
        Next

        If materialSmallAmount < 0 Then
            numberSign = -1
            remainingAmount = materialSmallAmount * -1
        Else
            numberSign = 1
            remainingAmount = materialSmallAmount
        End If
        proceedConversion = False
        ' The target unit is looked up first; when it is absent, the local flag switches to the
        ' all-units breakdown.
        If isConvertToAllUnit = False Then
            For i = 0 To dtResult.Rows.Count - 1
                If stockCountUnitLargeID = dtResult.Rows(i).Item("UnitLargeID") Then
                    proceedConversion = True
                    Exit For
                End If
            Next
            If proceedConversion = False Then
                isConvertToAllUnit = True
            End If
        End If

        For i = 0 To dtResult.Rows.Count - 1
            If isConvertToAllUnit = False Then
                If stockCountUnitLargeID = dtResult.Rows(i).Item("UnitLargeID") Then
                    proceedConversion = True
                Else
                    proceedConversion = False
                End If
            Else
                proceedConversion = True
            End If
            If proceedConversion = True Then
                unitRatio = dtResult.Rows(i).Item("UnitSmallRatio") / dtResult.Rows(i).Item("UnitLargeRatio")
                If unitRatio = 0 Then
                    unitRatio = 1
                End If
                ' In all-units mode, 27 at ratio 12 gives 2 here and leaves 3 for later rows. In
                ' single-unit mode it gives 27 ÷ 12 = 2.25 and leaves nothing.
                If unitRatio <> 1 Then
                    If isConvertToAllUnit = True Then
                        numberOfUnit = Fix(remainingAmount / unitRatio)
                        remainingAmount = remainingAmount Mod unitRatio
                        If numberOfUnit > 0 Then
                            dtResult.Rows(i).Item("AmountInUnit") = numberOfUnit * numberSign
                        End If
                    Else
                        dtResult.Rows(i).Item("AmountInUnit") = (remainingAmount / unitRatio) * numberSign
                        remainingAmount = 0
                    End If
                Else
                    ' A ratio-1 unit takes everything that remains.
                    dtResult.Rows(i).Item("AmountInUnit") = (remainingAmount) * numberSign
                    remainingAmount = 0
                End If
            End If
        Next

        ' What no row took is added to the last row as a fraction of its unit: with only a
        ' ratio-12 row and 27 small units, that row ends at 2 + 3/12 = 2.25.
        If remainingAmount <> 0 Then
            i = dtResult.Rows.Count - 1
            unitRatio = dtResult.Rows(i).Item("UnitSmallRatio") / _
                                dtResult.Rows(i).Item("UnitLargeRatio")
            If unitRatio = 0 Then
                unitRatio = 1
            End If
            If unitRatio <> 1 Then
                dtResult.Rows(i).Item("AmountInUnit") = dtResult.Rows(i).Item("AmountInUnit") + ((remainingAmount / unitRatio) * numberSign)
            Else
                dtResult.Rows(i).Item("AmountInUnit") = dtResult.Rows(i).Item("AmountInUnit") + ((remainingAmount) * numberSign)
            End If
        End If

        Return dtResult
    End Function
#End Region
#Region "Function for Product use this material."
    ''' <summary>
    ''' Lists the products that use the material with the given code in the inventory group and
    ''' period, as ProductComponentDetail_Data entries. Returns False with the exception text on
    ''' failure.
    ''' </summary>
    Public Shared Function ListProductDataUseSelectedMaterial(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                              ByVal groupOfInvID As String, _
                                                              ByVal materialCode As String, _
                                                              ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                              ByVal reportID As String, _
                                                              ByVal numberDecimalInFormat As Integer, _
                                                              ByRef productDataList As List(Of ProductComponentDetail_Data), _
                                                              ByRef resultText As String) As Boolean
        Dim dtResult As DataTable
        Dim dbDateFrom As String
        Dim dbDateTo As String

        Dim i As Integer

        ' Dates are turned into MySQL date text before the query.
        dbDateFrom = FormatDateForMySQL(dateFrom)
        dbDateTo = FormatDateForMySQL(dateTo)

        ' The list is created before the Try, so a failure leaves the entries added so far.
        productDataList = New List(Of ProductComponentDetail_Data)

        Try
            dtResult = StockcardSQL.ListProductUseThisMaterial(dbUtil, docConn, _
                                                               materialCode, groupOfInvID, dbDateFrom, dbDateTo)

            For i = 0 To dtResult.Rows.Count - 1
                ' DBNull unit names become "" in the result table before the entry is built.
                If IsDBNull(dtResult.Rows(i).Item("UnitSmallName")) Then
                    dtResult.Rows(i).Item("UnitSmallName") = ""
                End If
                productDataList.Add(ProductComponentDetail_Data.NewProductComponentDetail(dtResult.Rows(i).Item("ProductID"), dtResult.Rows(i).Item("ProductCode"), dtResult.Rows(i).Item("ProductName"), _
                                                                                          dtResult.Rows(i).Item("MaterialID"), dtResult.Rows(i).Item("MaterialCode"), dtResult.Rows(i).Item("MaterialName"), _
                                                                                          dtResult.Rows(i).Item("MaterialAmount"), _
                                                                                          dtResult.Rows(i).Item("UnitSmallName")))
            Next

        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

#End Region
    ''' <summary>
    ''' Delegates to StockcardSQL with Date.MinValue for both dates, an empty string, True and the
    ''' log file name.
    ''' </summary>
    Public Shared Sub GH_CalculateSummaryMaterialPerDocumentType(ByVal dbUtil As CDBUtil, _
                                                ByVal docConn As MySqlConnection, ByVal logFileName As String)
        StockcardSQL.GH_CalculateDataToSummaryMaterialPerDocumentType(dbUtil, docConn, Date.MinValue, Date.MinValue, "", True, logFileName)
    End Sub
    ''' <summary>
    ''' Passes every argument unchanged to CompareStockReportModule and returns its list. The ByRef
    ''' dates, column list and result text come back from there.
    ''' </summary>
    Public Shared Function GH_CompareStockcardAndStockCount_Summary_Report(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, _
                                                                           ByVal isForSummaryCompareReport As Boolean, _
                                                                           ByVal stockCountDocType As Integer, _
                                                                           ByVal groupOfInvID As String, _
                                                                           ByVal dateFrom As Date, ByVal dateTo As Date, _
                                                                           ByVal orderingType As Integer, _
                                                                           ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, _
                                                                           ByVal showMaterialGroupAndDeptHeader As Boolean, _
                                                                           ByVal reportID As String, _
                                                                           ByVal numberDecimalInFormat As Integer, _
                                                                           ByRef stockStartDate As Date, _
                                                                           ByRef stockEndDate As Date, _
                                                                           ByRef stockCardColumnList As List(Of StockCardColumn_Data), _
                                                                           ByRef resultText As String) As List(Of CompareStock_Report_Data)
        Return CompareStockReportModule.GH_CompareStockcardAndStockCountDetail(dbUtil, docConn, isForSummaryCompareReport, _
                                                                               stockCountDocType, _
                                                                               groupOfInvID, dateFrom, dateTo, _
                                                                               orderingType, orderGroup, orderDept, orderMaterial, _
                                                                               showMaterialGroupAndDeptHeader, reportID, numberDecimalInFormat, _
                                                                               stockStartDate, stockEndDate, stockCardColumnList, resultText)
    End Function
End Class
