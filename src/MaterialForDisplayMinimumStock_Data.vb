''' <summary>
''' Holds one material's place in the group, department and material hierarchy, its unit name and
''' two unit ratios, and its minimum and current stock, each stored both as a small-unit amount and
''' as a display amount. The shared factory creates an instance, copies each of its sixteen
''' arguments into the matching field and returns it. The factory does no conversion between
''' small-unit and display amounts and does no checks on them, so callers must pass both forms
''' consistently. unitLargeRatio comes before unitSmallRatio in the argument list but is assigned
''' after it; the order of assignment has no effect. All fields are public and stay writable after
''' creation.
''' </summary>
Public Class MaterialForDisplayMinimumStock_Data
    Public MaterialGroupID As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String
    Public MaterialDeptID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public UnitName As String
    Public UnitLargeRatio As Decimal
    Public UnitSmallRatio As Decimal
    Public MimimumStock_SmallAmount As Decimal
    Public CurrentStock_SmallAmount As Decimal
    Public MimimumStock_DisplayAmount As Decimal
    Public CurrentStock_DisplayAmount As Decimal
    Public Shared Function NewMaterialDataForDisplayMinimumStock( _
        ByVal materialGroupID As Integer, ByVal materialGroupCode As String, ByVal materialGroupName As String, _
        ByVal materialDeptID As Integer, ByVal materialDeptCode As String, ByVal materialDeptName As String, _
        ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, _
        ByVal unitName As String, ByVal unitLargeRatio As Decimal, ByVal unitSmallRatio As Decimal, _
        ByVal minStockSmallAmount As Decimal, ByVal currentStockSmallAmount As Decimal, _
        ByVal minStockDisplayAmount As Decimal, ByVal currentStockDisplayAmount As Decimal) As MaterialForDisplayMinimumStock_Data

        Dim newMaterial As New MaterialForDisplayMinimumStock_Data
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
        newMaterial.UnitLargeRatio = unitLargeRatio

        newMaterial.MimimumStock_SmallAmount = minStockSmallAmount
        newMaterial.CurrentStock_SmallAmount = currentStockSmallAmount
        newMaterial.MimimumStock_DisplayAmount = minStockDisplayAmount
        newMaterial.CurrentStock_DisplayAmount = currentStockDisplayAmount

        Return newMaterial
    End Function
End Class
