''' <summary>
''' Records one material used in one product: the product's ID, code and name, the material's ID,
''' code and name, the amount of material and its unit name. The shared factory copies its eight
''' arguments into a new instance, putting materialCode into MaterailCode and materialUnitName into
''' UnitName. Nothing is validated, so amounts and units are stored as given.
''' </summary>
Public Class ProductComponentDetail_Data
    Public ProductID As Integer
    Public ProductCode As String
    Public ProductName As String
    Public MaterialID As Integer
    Public MaterailCode As String
    Public MaterialName As String
    Public MaterialAmount As Decimal
    Public UnitName As String
    Public Shared Function NewProductComponentDetail(ByVal productID As Integer, ByVal productCode As String, ByVal productName As String, _
                                                     ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, _
                                                     ByVal materialAmount As Decimal, ByVal materialUnitName As String) As ProductComponentDetail_Data
        Dim newData As New ProductComponentDetail_Data
        newData.ProductID = productID
        newData.ProductCode = productCode
        newData.ProductName = productName
        newData.MaterialID = materialID
        newData.MaterailCode = materialCode
        newData.MaterialName = materialName
        newData.MaterialAmount = materialAmount
        newData.UnitName = materialUnitName
        Return newData
    End Function

End Class
