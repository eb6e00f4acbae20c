Imports System.IO
Imports POSMySQL.POSControl

' One fresh database for the whole run: the project's schema scripts, then the rows below.
' STOCKCARD_TEST_SERVER gives the server (scripts/start-db starts one on port 3307).
Public Class DatabaseFixture
    Implements IDisposable

    Public ReadOnly DbUtil As New CDBUtil
    Public ReadOnly Conn As MySqlConnection

    Public Sub New()
        Dim server As String = Environment.GetEnvironmentVariable("STOCKCARD_TEST_SERVER")
        If String.IsNullOrEmpty(server) Then server = "Server=127.0.0.1;Port=3307;Uid=root;Pwd=;"
        Using admin As New MySqlConnection(server)
            admin.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS stockcard_test; CREATE DATABASE stockcard_test CHARACTER SET utf8mb4", admin).ExecuteNonQuery()
        End Using
        Conn = New MySqlConnection(server & "Database=stockcard_test;")
        Conn.Open()
        For Each script In {"Schema.sql", "LanguageText.sql"}
            Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script)))
        Next
        Seed()
    End Sub

    ' Runs sql with values bound to @p0, @p1, ...
    Public Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using command As New MySqlCommand(sql, Conn)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Public Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Dim names(values.Length - 1) As String
        For i As Integer = 0 To values.Length - 1
            names(i) = "@p" & i
        Next
        Exec("INSERT INTO " & table & " VALUES (" & String.Join(", ", names) & ")", values)
    End Sub

    ' A document of ProductLevelID = ShopID = shop, approved (status 2) unless status says otherwise,
    ' with (materialID, small amount) pairs.
    Public Sub AddDocument(ByVal documentID As Integer, ByVal shop As Integer, ByVal typeID As Integer, ByVal day As Date, ByVal ParamArray lines() As Decimal)
        AddDocumentWithStatus(documentID, shop, typeID, day, 2, lines)
    End Sub

    Public Sub AddDocumentWithStatus(ByVal documentID As Integer, ByVal shop As Integer, ByVal typeID As Integer, ByVal day As Date, ByVal status As Integer, ByVal lines() As Decimal)
        Insert("Document", documentID, shop, typeID, status, day, day.Year, day.Month, documentID, shop, 0, 0, 0, 0, 0, day.AddHours(documentID), day.AddHours(documentID), DBNull.Value)
        For i As Integer = 0 To lines.Length - 1 Step 2
            Insert("DocDetail", documentID, shop, CInt(lines(i)), lines(i + 1), lines(i + 1), 0, 0)
        Next
    End Sub

    Private Sub Seed()
        Insert("ProductLevel", 1, "S1", "Main Shop", 0, 1, 0)
        Insert("ProductLevel", 2, "S2", "Branch Shop", 0, 0, 1)
        Insert("Property", 1, DBNull.Value, 1)
        Insert("MaterialGroup", 1, "G1", "Packaging", 0)
        Insert("MaterialGroup", 2, "G2", "Dry Food", 0)
        Insert("MaterialDept", 11, 1, "D11", "Cups", 0)
        Insert("MaterialDept", 21, 2, "D21", "Flour", 0)
        Insert("UnitSmall", 1, "Piece")
        Insert("UnitSmall", 2, "Gram")
        Insert("UnitLarge", 1, "Box")
        Insert("UnitLarge", 2, "Piece")
        Insert("UnitLarge", 3, "Kg")
        Insert("UnitLarge", 4, "Gram")
        Insert("UnitRatio", 1, 1, 12, 1, 0)
        Insert("UnitRatio", 1, 2, 1, 1, 0)
        Insert("UnitRatio", 2, 3, 1000, 1, 0)
        Insert("UnitRatio", 2, 4, 1, 1, 0)
        ' Materials: ID, dept, code, name, small unit, minimum stock, deleted.
        Insert("Materials", 101, 11, "M101", "Paper Cup", 1, 120, 0)
        Insert("Materials", 102, 11, "M102", "Cup Lid", 1, 20, 0)
        Insert("Materials", 201, 21, "M201", "Wheat Flour", 2, 0, 0)
        ' Units that are incomplete: a small unit without ratios (the straw, which sorts between the
        ' lid and the flour), a ratio to a large unit that does not exist, and a small unit that
        ' does not exist. The cards leave these materials out.
        Insert("MaterialGroup", 3, "G3", "Unchecked", 0)
        Insert("MaterialDept", 31, 3, "D31", "Unchecked", 0)
        Insert("UnitSmall", 3, "Bag")
        Insert("UnitSmall", 4, "Spoon")
        Insert("UnitRatio", 4, 9, 10, 1, 0)
        Insert("Materials", 103, 11, "M103", "Straw", 3, 0, 0)
        Insert("Materials", 104, 31, "M104", "Sugar", 4, 0, 0)
        Insert("Materials", 105, 31, "M105", "Napkin", 99, 0, 0)
        ' The cup is shown and counted in boxes.
        Insert("MaterialDocumentTypeUnitSetting", 1, 7, 101, 1, 1, 1)
        For Each shop In {0, 1, 2}
            For Each lang In {1, 2}
                For Each t In New Object()() {New Object() {1, "RV", "Receive", 1}, New Object() {2, "WS", "Waste", -1}, _
                                              New Object() {7, "MS", "Monthly Count", 0}, New Object() {8, "RC", "Receipt", -1}, _
                                              New Object() {10, "SO", "Opening Stock", 1}, New Object() {20, "SL", "Sale", -1}, _
                                              New Object() {21, "VD", "Void", 1}, New Object() {30, "WC", "Weekly Count", 0}}
                    Insert("DocumentType", t(0), shop, lang, 0, t(1), t(2), t(3), 0)
                Next
            Next
        Next
        Insert("DocumentTypeGroup", 1, "RCV", "Receive", 1, 0)
        Insert("DocumentTypeGroup", 2, "WST", "Waste", 2, 1)
        Insert("DocumentTypeGroup", 3, "SAL", "Sale", -1, 1)
        Insert("DocumentTypeGroupValue", 1, 1)
        Insert("DocumentTypeGroupValue", 2, 2)
        Insert("DocumentTypeGroupValue", 20, 3)
        Insert("DocumentTypeGroupValue", 21, 3)
        ' November 2026 in the main shop: opening on the 1st, a receipt, waste, a sale, and a draft
        ' receipt that no report counts.
        AddDocument(1, 1, 10, #11/1/2026#, 101, 120, 102, 30, 201, 5000)
        AddDocument(2, 1, 1, #11/5/2026#, 101, 24, 201, 2000, 103, 7)
        AddDocument(3, 1, 2, #11/10/2026#, 101, 6)
        AddDocument(4, 1, 20, #11/12/2026#, 101, 30, 102, 10, 201, 1500)
        AddDocumentWithStatus(5, 1, 1, #11/15/2026#, 1, New Decimal() {101, 999})
        ' Count lists of the main shop, and a monthly count document (50) in its document units:
        ' 9 boxes of cups (as in stock), 2 boxes of lids (20 pieces in stock), 5 kg of flour and
        ' 7 straws.
        Insert("MonthlyStockMaterial", 1, 101)
        Insert("MonthlyStockMaterial", 1, 102)
        Insert("DailyStockMaterial", 1, 101)
        Insert("WeeklyStockMaterial", 1, 102)
        Insert("StockCountMaterial", 5, 1, 201)
        Insert("DocDetailTemp", 50, 1, 101, 0, 9, 1)
        Insert("DocDetailTemp", 50, 1, 102, 0, 2, 1)
        Insert("DocDetailTemp", 50, 1, 201, 0, 5, 3)
        Insert("DocDetailTemp", 50, 1, 103, 0, 7, 0)
        ' Weekly count (type 30) of 15 November: 8 boxes of cups counted against 9 in stock, 18 lids
        ' as in stock. The comparison takes the waste group as both sale and waste figure.
        Insert("Document", 30, 1, 30, 2, #11/15/2026#, 2026, 11, 30, 1, 0, 0, 0, 0, 0, #11/15/2026#, #11/15/2026#, "counted late")
        Insert("DocDetail", 30, 1, 101, 96, 8, 9, 1)
        Insert("DocDetail", 30, 1, 102, 18, 18, 18, 2)
        Insert("GH_CompareWeeklyCount_ConfigSetting", 7, DBNull.Value, 2, "2")
        ' The receipt comes from template HQ; December has a waste of 40 lids and no opening.
        Insert("DocumentTemplate", 1, 1, "HQ")
        Exec("UPDATE Document SET FromTemplateID = 1, FromTemplateShopID = 1 WHERE DocumentID = 2")
        AddDocument(6, 1, 2, #12/3/2026#, 102, 40)
        ' A coffee uses one cup and one lid. Receipt 15 sells 3 coffees; receipt 16 sold 2 and was
        ' voided at noon.
        Insert("ProductGroup", 1, 1)
        Insert("ProductDept", 1, 1)
        Insert("Products", 1001, 1, "P1001", "Coffee", 0)
        Insert("SaleMode", 1, 0)
        Insert("PComponentGroup", 1, 1001, 1, #1/1/2026#, DBNull.Value, 0)
        Insert("ProductComponent", 1, 1001, 1, 101, 1)
        Insert("ProductComponent", 1, 1001, 1, 102, 1)
        Insert("OrderTransaction", 1, 1, 2, 8, 2026, 11, 15, #11/12/2026#, 1, 0, 1, #11/12/2026 10:00:00 AM#, DBNull.Value)
        Insert("OrderDetail", 1, 1, 1001, 3, 1, 0, 1)
        Insert("OrderTransaction", 2, 1, 8, 8, 2026, 11, 16, #11/12/2026#, 1, 0, 1, #11/12/2026 11:00:00 AM#, #11/12/2026 12:00:00 PM#)
        Insert("OrderDetail", 2, 1, 1001, 2, 1, 0, 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub
End Class

<CollectionDefinition("db")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
