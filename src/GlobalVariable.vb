''' <summary>
''' Holds project-wide integer codes for document types, stock view grouping, stock card form
''' variants and material list filters, plus display labels for stock card and per-material rows. As
''' a Module, its members can be used anywhere in the project without qualifying them with the
''' module name.
''' </summary>
Module GlobalVariable
    ''' <summary>
    ''' Document type codes; all values in this module's document set are distinct but not
    ''' contiguous, so never infer a type from a numeric range.
    ''' </summary>
    Public Const DOCUMENTTYPE_TRANSFERSTOCK As Integer = 10
    Public Const DOCUMENTTYPE_ROTRANSFER As Integer = 25
    Public Const DOCUMENTTYPE_ROTRANSFERWITHCOST As Integer = 47
    Public Const DOCUMENTTYPE_DIRECTRO As Integer = 39
    Public Const DOCUMENTTYPE_RETURNTOVENDOR As Integer = 40
    Public Const DOCUMENTTYPE_TRANSFER As Integer = 3
    Public Const DOCUMENTTYPE_TRANSFERWITHCOST As Integer = 46
    Public Const DOCUMENTTYPE_REQUEST As Integer = 17

    Public Const DOCUMENTTYPE_ADJUSTDIRECTRO As Integer = 50
    Public Const DOCUMENTTYPE_ADJUSTROPO As Integer = 53
    Public Const DOCUMENTTYPE_ADJUSTTRANSFERSTOCK As Integer = 54
    Public Const DOCUMENTTYPE_PREPAREDOCUMENT As Integer = 55
    Public Const DOCUMENTTYPE_ROANDCREATEPO As Integer = 56

    Public Const DOCUMENTTYPE_MONTHLYSTOCK As Integer = 7
    Public Const DOCUMENTTYPE_DAILYSTOCK As Integer = 24
    Public Const DOCUMENTTYPE_WEEKLYSTOCK As Integer = 30

    ''' <summary>
    ''' The bakery document codes are grouped at 1000 and above, apart from the other document
    ''' codes.
    ''' </summary>
    Public Const DOCUMENTTYPE_TRANSFERBAKERY_TELRALIX As Integer = 1000
    Public Const DOCUMENTTYPE_ROTRANSFERBAKERY_TELRALIX As Integer = 1001
    Public Const DOCUMENTTYPE_REQUESTBAKERY_TELRALIX As Integer = 1002

    Public Const DOCUMENTTYPE_SALE As Integer = 20
    Public Const DOCUMENTTYPE_VOID As Integer = 21
    Public Const DOCUMENTTYPE_RECEIPT As Integer = 8

    ''' <summary>
    ''' A field rather than a constant, starting at 1, so code can change it at run time.
    ''' </summary>
    Public DocYearSettingType As Integer = 1

    ''' <summary>
    ''' Grouping mode codes for the stock view, either 0 or 1.
    ''' </summary>
    Public Const VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB As Integer = 0
    Public Const VIEWSTOCKTYPE_GROUPBYMATERIALREPORTMATERIALGROUPING As Integer = 1

    ''' <summary>
    ''' Stock card form variant codes, 0 for the default form or 1.
    ''' </summary>
    Public Const STOCKCARDFORM_DEFAULT As Integer = 0
    Public Const STOCKCARDFORM_DOROFORM As Integer = 1


    ''' <summary>
    ''' Material list filter codes 0 to 4, declared as fields, so they cannot serve where a constant
    ''' expression is required.
    ''' </summary>
    Public LISTMATERIAL_ALL As Integer = 0
    Public LISTMATERIAL_MONTHLYSTOCK As Integer = 1
    Public LISTMATERIAL_WEEKYSTOCK As Integer = 2
    Public LISTMATERIAL_DAILYSTOCK As Integer = 3
    Public LISTMATERIAL_STOCKCOUNTTABLE As Integer = 4

    ''' <summary>
    ''' Stock card row labels; Friend scope keeps them visible only inside this assembly.
    ''' </summary>
    Friend strText_StockCard_InitialAmount As String = "Begin"
    Friend strText_StockCard_EndingAmount As String = "Ending"
    Friend strText_StockCard_AmountLeft As String = "Summary"
    Friend strText_StockCard_ActualUse As String = "Actual Use"

    ''' <summary>
    ''' Per-material row labels; "Summary" is also the stock card amount-left label.
    ''' </summary>
    Friend strText_EachMaterial_InitialAmount As String = "Initial"
    Friend strText_EachMaterial_MovementAmount As String = "Movement"
    Friend strText_EachMaterial_SummaryAmount As String = "Summary"
    Friend strText_EachMaterial_MovementFromSale As String = "Sale"
    Friend strText_EachMaterial_MovementFromVoid As String = "Void"

End Module
