''' <summary>
''' Holds data for a stock comparison report. A CompareStock_Report_Data pairs one material's
''' description with a list of per-shop entries. Each entry carries stock card rows (column name,
''' column type code, display text and small-unit amount), a large-unit text and a block of stock
''' count figures. StockCardColumn_Data describes a report column and holds the column type codes as
''' constants. Every class is a set of public fields; the factories only copy their arguments, and
''' the constructor here makes sure neither member starts as Nothing.
''' </summary>
Public Class CompareStock_Report_Data
    Public MaterialData As MaterialForDisplayStock_Data
    Public CompareStockPerShopList As List(Of CompareStock_DisplayByShop_Data)
    Public Sub New()
        MaterialData = New MaterialForDisplayStock_Data
        CompareStockPerShopList = New List(Of CompareStock_DisplayByShop_Data)
    End Sub
End Class
''' <summary>
''' Material description for the stock card view: the same hierarchy fields as the minimum-stock
''' material, plus a document date and only the small-unit ratio, with no stock amounts.
''' </summary>
Public Class MaterialForDisplayStock_Data
    Public MaterialGroupID As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String
    Public MaterialDeptID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public DocumentDate As Date
    Public UnitName As String
    Public UnitSmallRatio As Decimal
    ''' <summary>
    ''' Copies twelve arguments into a new instance. docDate is the last parameter and is stored in
    ''' DocumentDate.
    ''' </summary>
    Public Shared Function NewMaterialDataForDisplayStockcard( _
        ByVal materialGroupID As Integer, ByVal materialGroupCode As String, ByVal materialGroupName As String, _
        ByVal materialDeptID As Integer, ByVal materialDeptCode As String, ByVal materialDeptName As String, _
        ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, _
        ByVal unitName As String, ByVal unitSmallRatio As Decimal, ByVal docDate As Date) As MaterialForDisplayStock_Data
        
        Dim newMaterial As New MaterialForDisplayStock_Data
        newMaterial.MaterialGroupID = materialGroupID
        newMaterial.MaterialGroupCode = materialGroupCode
        newMaterial.MaterialGroupName = materialGroupName
        newMaterial.MaterialDeptID = materialDeptID
        newMaterial.MaterialDeptCode = materialDeptCode
        newMaterial.MaterialDeptName = materialDeptName
        newMaterial.MaterialID = materialID
        newMaterial.MaterialCode = materialCode
        newMaterial.MaterialName = materialName
        newMaterial.UnitName = unitName
        newMaterial.UnitSmallRatio = unitSmallRatio
        newMaterial.DocumentDate = docDate
        Return newMaterial
    End Function
End Class
''' <summary>
''' Describes one report column: the document type group it belongs to, its header and grouping
''' labels, and a type code.
''' </summary>
Public Class StockCardColumn_Data
    Public DocumentTypeGroupID As Integer
    Public GroupHeader As String
    Public GroupName As String
    Public ColumnGroupName As String
    Public ColumnName As String
    Public ColumnType As Integer
    ''' <summary>
    ''' Codes a ColumnType may hold. -99 lies outside the positive range 1 to 6, so it cannot be
    ''' mistaken for any of the other codes.
    ''' </summary>
    Public Const COLUMNTYPE_STOCKMOVEMENT As Integer = 1
    Public Const COLUMNTYPE_SALEMOVEMENT As Integer = 2
    Public Const COLUMNTYPE_INITAMOUNT As Integer = 3
    Public Const COLUMNTYPE_ENDINGAMOUNT As Integer = 4
    Public Const COLUMNTYPE_SUMMARYAMOUNT As Integer = 5
    Public Const COLUMNTYPE_ACTUALUSE As Integer = 6
    Public Const COLUMNTYPE_UNKNOWNMAPPING As Integer = -99
    ''' <summary>
    ''' docTypeGroup is stored in DocumentTypeGroupID; every other argument goes to the field of the
    ''' same name.
    ''' </summary>
    Public Shared Function NewStockCardColumn(ByVal docTypeGroup As Integer, ByVal groupHeader As String, ByVal groupName As String _
                                              , ByVal columnGroupName As String, ByVal columnName As String, ByVal columnType As Integer) As StockCardColumn_Data
        Dim newColumn As New StockCardColumn_Data
        newColumn.DocumentTypeGroupID = docTypeGroup
        newColumn.GroupHeader = groupHeader
        newColumn.GroupName = groupName
        newColumn.ColumnGroupName = columnGroupName
        newColumn.ColumnName = columnName
        newColumn.ColumnType = columnType
        Return newColumn
    End Function
End Class
''' <summary>
''' One stock card value. DisplayAmount is preformatted text and UnitSmallAmount is the number; they
''' are set separately and nothing here keeps them in step.
''' </summary>
Public Class StockCard_Data
    Public ColumnName As String
    Public ColumnType As Integer
    Public DisplayAmount As String
    Public UnitSmallAmount As Decimal
    Public Shared Function NewStockCardData(ByVal columnName As String, ByVal columnType As Integer, ByVal displayAmount As String, ByVal unitSmallAmount As Decimal) As StockCard_Data
        Dim newStockCard As New StockCard_Data
        newStockCard.ColumnName = columnName
        newStockCard.ColumnType = columnType
        newStockCard.DisplayAmount = displayAmount
        newStockCard.UnitSmallAmount = unitSmallAmount
        Return newStockCard
    End Function
End Class
''' <summary>
''' Per-shop entry. Field initializers run for each new instance, so every entry starts with an
''' empty StockCardList, an empty large-unit text and its own StockCountData instead of Nothing.
''' </summary>
Public Class CompareStock_DisplayByShop_Data
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String
    Public StockCardList As New List(Of StockCard_Data)
    Public StockCard_AmountInLargeUnit As String = ""
    Public StockCountData As New CompareStock_StockCount_Data
    ''' <summary>
    ''' Sets only the three inventory fields; the list, text and count data keep their initial
    ''' values.
    ''' </summary>
    Public Shared Function NewCompareStockByShopData(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String) As CompareStock_DisplayByShop_Data
        Dim newData As New CompareStock_DisplayByShop_Data
        newData.InventoryID = invID
        newData.InventoryCode = invCode
        newData.InventoryName = invName
        Return newData
    End Function
End Class
''' <summary>
''' Stock count comparison for one shop, kept both as display strings and as decimal figures.
''' Nothing in this class computes one form from the other. Unset decimals are zero and unset
''' strings are Nothing.
''' </summary>
Public Class CompareStock_StockCount_Data
    Public StockCardStartDate As Date
    Public StockCardEndDate As Date
    Public StockCountDate As Date
    Public Display_StockAmount As String
    Public Display_CountAmount As String
    Public Display_DiffAmount As String
    Public Display_CompareWithSaleAmountPercent As String
    Public Display_CompareWithStockAndSalePercent As String
    Public Display_CompareWithWasteAndSalePercent As String
    Public StockCountNote As String


    ''' <summary>
    ''' Numeric figures in small units; the Percent fields sit next to them and follow no formula
    ''' shown here.
    ''' </summary>
    Public StockSmallAmount As Decimal
    Public CountSmallAmount As Decimal
    Public DiffSmallAmount As Decimal
    Public CompareWithSaleSmallAmount As Decimal
    Public CompareWithWasteSmallAmount As Decimal
    Public CompareWithSaleSmallAmountPercent As Decimal
    Public CompareWithStockAndSaleSmallAmountPercent As Decimal
    Public CompareWithWasteAndSaleSmallAmountPercent As Decimal
End Class
