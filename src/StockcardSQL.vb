Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeProgramProperty.ProgramPropertyFunction

Class StockcardSQL
    ''' <summary>
    ''' Fills three ordering tables (group, department, material) whose AUTO_INCREMENT column
    ''' records the position at which each ID was inserted. CreateStockcardSummaryTempTable joins
    ''' them, sorts on those position columns and then drops them through
    ''' DropMaterialOrderingTempTable. For example, materials selected in code order A, B, C get
    ''' MaterialOrdering 1, 2, 3. Only the two grouping types handled below create tables; any other
    ''' stockCardGroupingType leaves none.
    ''' </summary>
    Private Shared Sub CreateAndInsertDataInMaterialOrderingTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportID As String, ByVal stockCardGroupingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer)
        Dim strOrderingGroup As String
        Dim strSql As String
        ' VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB takes groups and departments from the
        ' MaterialGroup and MaterialDept tables.
        ' VIEWSTOCKTYPE_GROUPBYMATERIALREPORTMATERIALGROUPING takes them from two fixed rows and
        ' from the Report_Material_Grouping table.
        Select Case stockCardGroupingType
            Case VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB
                ' orderGroup 0 and 1 both sort groups by code; 2 and any other value sort them by
                ' name.
                Select Case orderGroup
                    Case 0
                        strOrderingGroup = " MaterialGroupCode, MaterialGroupID "
                    Case 1
                        strOrderingGroup = " MaterialGroupCode, MaterialGroupID "
                    Case 2
                        strOrderingGroup = " MaterialGroupName, MaterialGroupName "
                    Case Else
                        strOrderingGroup = " MaterialGroupName, MaterialGroupName "
                End Select
                'Group
                'Drop Temp Table
                strSql = "Drop Table If Exists StockMaterialGroupOrdering" & reportID & ";"
                ' The drop is needed because the next statement is Create If Not Exists. Without
                ' it, a table left by an earlier run with the same reportID would survive with its
                ' old rows and its AUTO_INCREMENT counter, and every ordering number would shift.
                dbUtil.sqlExecute(strSql, objCnn)
                ' The AUTO_INCREMENT primary key numbers rows 1, 2, 3 in insert order. Later
                ' queries sort on that number, not on the ID.
                strSql = "Create Table If Not Exists StockMaterialGroupOrdering" & reportID & " (MaterialGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialGroupID int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                ' The index on MaterialGroupID serves the join from MaterialGroup to this table in
                ' the material listing queries.
                strSql = "ALTER TABLE StockMaterialGroupOrdering" & reportID & " ADD INDEX  StockMaterialGroupOrdering" & reportID & "Index (MaterialGroupID);"
                dbUtil.sqlExecute(strSql, objCnn)
                ' The Select is ordered, so rows are inserted in that order and get consecutive
                ' ordering numbers. Only non-deleted groups get a row, so the later inner join
                ' also leaves out materials under deleted groups.
                strSql = "Insert INTO StockMaterialGroupOrdering" & reportID & "(MaterialGroupID) Select MaterialGroupID From MaterialGroup Where Deleted = 0 Order by " & strOrderingGroup
                dbUtil.sqlExecute(strSql, objCnn)

                'Dept
                'Drop Temp Table
                Select Case orderDept
                    ' orderDept 2 sorts departments by name; 0, 1 and any other value sort by
                    ' code. MaterialDeptID breaks ties, so two departments with the same code
                    ' still keep a fixed relative order.
                    Case 0
                        strOrderingGroup = " MaterialDeptCode, MaterialDeptID "
                    Case 1
                        strOrderingGroup = " MaterialDeptCode, MaterialDeptID "
                    Case 2
                        strOrderingGroup = " MaterialDeptName, MaterialDeptID "
                    Case Else
                        strOrderingGroup = " MaterialDeptCode, MaterialDeptID "
                End Select
                strSql = "Drop Table If Exists StockMaterialDeptOrdering" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Create Table If Not Exists StockMaterialDeptOrdering" & reportID & " (MaterialDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialDeptID int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockMaterialDeptOrdering" & reportID & " ADD INDEX  StockMaterialDeptOrdering" & reportID & "Index (MaterialDeptID);"
                dbUtil.sqlExecute(strSql, objCnn)
                ' Uses the same pattern as the group table: only non-deleted departments, numbered
                ' in the chosen sort order.
                strSql = "Insert INTO StockMaterialDeptOrdering" & reportID & "(MaterialDeptID) Select MaterialDeptID From MaterialDept Where Deleted = 0 Order by " & strOrderingGroup
                dbUtil.sqlExecute(strSql, objCnn)

                'Material
                'Drop Temp Table
                Select Case orderMaterial
                    ' orderMaterial 2 sorts materials by name and every other value sorts by code,
                    ' with MaterialID breaking ties.
                    Case 0
                        strOrderingGroup = " MaterialCode, MaterialID "
                    Case 1
                        strOrderingGroup = " MaterialCode, MaterialID "
                    Case 2
                        strOrderingGroup = " MaterialName, MaterialID "
                    Case Else
                        strOrderingGroup = " MaterialCode, MaterialID "
                End Select
                strSql = "Drop Table If Exists StockMaterialOrdering" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Create Table If Not Exists StockMaterialOrdering" & reportID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialID int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockMaterialOrdering" & reportID & " ADD INDEX  StockMaterialOrdering" & reportID & "Index (MaterialID);"
                dbUtil.sqlExecute(strSql, objCnn)
                ' Only non-deleted materials get a row, so deleted materials never reach the
                ' selection table through joins with this table.
                strSql = "Insert INTO StockMaterialOrdering" & reportID & "(MaterialID) Select MaterialID From Materials Where Deleted = 0 Order by " & strOrderingGroup
                dbUtil.sqlExecute(strSql, objCnn)
            ' In this grouping the group and department tables also carry code and name columns.
            ' The listing query reads group and department labels from them instead of from
            ' MaterialGroup and MaterialDept. orderGroup and orderDept are not used in this
            ' branch.
            Case VIEWSTOCKTYPE_GROUPBYMATERIALREPORTMATERIALGROUPING
                'Group
                'Drop Temp Table
                strSql = "Drop Table If Exists StockMaterialGroupOrdering" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Create Table If Not Exists StockMaterialGroupOrdering" & reportID & " (MaterialGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT, " & _
                         " MaterialGroupID int NOT NULL, MaterialGroupCode varchar(100) NULL,  MaterialGroupName varchar(100) NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockMaterialGroupOrdering" & reportID & " ADD INDEX  StockMaterialGroupOrdering" & reportID & "Index (MaterialGroupID);"
                dbUtil.sqlExecute(strSql, objCnn)
                ' Groups here are two fixed rows with IDs 1 and 2, not rows read from
                ' MaterialGroup. This grouping therefore shows at most these two groups, ordered 1
                ' then 2.
                strSql = "Insert INTO StockMaterialGroupOrdering" & reportID & "(MaterialGroupID, MaterialGroupCode, MaterialGroupName) " & _
                         "VALUES(1, '01', 'วัตถุดิบ'), (2, '02', 'Bakery'); "
                dbUtil.sqlExecute(strSql, objCnn)

                'Dept
                'Drop Temp Table
                strSql = "Drop Table If Exists StockMaterialDeptOrdering" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                ' MaterialGroupID links each report department to one of the two fixed groups. The
                ' index is on MaterialDeptCode because the listing query matches real departments
                ' to these rows by code, not by ID.
                strSql = "Create Table If Not Exists StockMaterialDeptOrdering" & reportID & " (MaterialDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT, " & _
                         " MaterialDeptID int NOT NULL, MaterialDeptCode varchar(100) NULL,  MaterialDeptName varchar(100) NULL, MaterialGroupID int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockMaterialDeptOrdering" & reportID & " ADD INDEX  StockMaterialDeptOrdering" & reportID & "Index (MaterialDeptCode);"
                dbUtil.sqlExecute(strSql, objCnn)
                ' SubGroupingID becomes the department ID, GroupingName the department name and
                ' GroupingID the group ID. Sorting by GroupingID and then Ordering makes the
                ' AUTO_INCREMENT follow the mapping table's own sequence within each group.
                ' Distinct collapses mapping rows that repeat the same values.
                strSql = "Insert INTO StockMaterialDeptOrdering" & reportID & "(MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialGroupID) Select Distinct SubGroupingID, MaterialDeptCode, GroupingName, GroupingID From Report_Material_Grouping " & _
                         "Order by GroupingID, Ordering "
                dbUtil.sqlExecute(strSql, objCnn)

                'Material
                'Drop Temp Table
                Select Case orderMaterial
                    ' Materials are ordered exactly as in the database-grouping branch.
                    Case 0
                        strOrderingGroup = " MaterialCode, MaterialID "
                    Case 1
                        strOrderingGroup = " MaterialCode, MaterialID "
                    Case 2
                        strOrderingGroup = " MaterialName, MaterialID "
                    Case Else
                        strOrderingGroup = " MaterialCode, MaterialID "
                End Select
                strSql = "Drop Table If Exists StockMaterialOrdering" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Create Table If Not Exists StockMaterialOrdering" & reportID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialID int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockMaterialOrdering" & reportID & " ADD INDEX  StockMaterialOrdering" & reportID & "Index (MaterialID);"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Insert INTO StockMaterialOrdering" & reportID & "(MaterialID) Select MaterialID From Materials Where Deleted = 0 Order by " & strOrderingGroup
                dbUtil.sqlExecute(strSql, objCnn)
        End Select
    End Sub
    ''' <summary>
    ''' Removes the three ordering tables. CreateStockcardSummaryTempTable calls it only after the
    ''' selection table is filled, because each material's position is by then stored in that
    ''' table's own MaterialOrdering column. Drop If Exists lets it run even when a table was never
    ''' created.
    ''' </summary>
    Private Shared Sub DropMaterialOrderingTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportID As String)
        Dim strSql As String
        'Drop Temp Table
        strSql = "Drop Table If Exists StockMaterialGroupOrdering" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockMaterialDeptOrdering" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockMaterialOrdering" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
    End Sub
    ''' <summary>
    ''' Works out how much of each material was consumed by sales. It expands product recipes into a
    ''' per-product material table, copies fallback-sale-mode recipes to sale modes that have none,
    ''' and multiplies by the quantities on closed receipts. With returnDataInTempTable True, the
    ''' materials come from StockcardSelectMaterial, which must already exist. In that mode
    ''' materialID is ignored, dtSaleDetail comes back empty, and the caller must read and drop
    ''' StockCardSaleDetailTemp. With False, only materialID is expanded and rows come back in
    ''' dtSaleDetail. Always returns 0.
    ''' </summary>
    Public Shared Function ListReceiptDetailFromSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvID As String, _
                ByVal dateFrom As Date, _
                ByVal dateTo As Date, _
                ByVal materialID As Integer, ByVal reportID As String, ByVal fSystemType As Integer, ByVal returnDataInTempTable As Boolean, ByRef dtSaleDetail As DataTable) As Integer
        Dim vDTComponentSaleMode As DataTable
        Dim intComponentSaleMode, intMaxSaleMode As Integer
        Dim vDT As DataTable
        Dim intI As Integer
        Dim strProductID, strDateFrom, strDateTo, strSql As String
        Dim strGroupOfINV As String
        ' A single inventory ID becomes an equality and a comma list becomes IN: "3" gives " = 3 "
        ' and "3,5" gives " IN (3,5) ". Every statement below puts a column name in front of the
        ' fragment.
        If InStr(groupOfInvID, ",", CompareMethod.Binary) = 0 Then
            strGroupOfINV = " = " & groupOfInvID & " "
        Else
            strGroupOfINV = " IN (" & groupOfInvID & ") "
        End If
        strDateFrom = FormatDateForMySQL(dateFrom)
        strDateTo = FormatDateForMySQL(dateTo)

        ' Holds one row per component group, material, product and sale mode. Each row stores the
        ' amount of material used per unit of that product and the inventory the row applies to.
        strSql = "Drop Table If Exists MaterialProductComponentTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists MaterialProductComponentTemp" & reportID & " (PGroupID int NOT NULL, MaterialID int NOT NULL, StartDate date NULL, EndDate date NULL, ProductID int NOT NULL, SaleMode tinyint NOT NULL, " & _
                 " UseAmount decimal(18,4) NOT NULL, InventoryID int NOT NULL DEFAULT '0'); "
        dbUtil.sqlExecute(strSql, objCnn)
        ' The composite index covers the columns joined when set products are expanded and when
        ' receipts are matched by product and sale mode.
        strSql = "ALTER TABLE MaterialProductComponentTemp" & reportID & " ADD INDEX  ComponentIndex" & reportID & "Index (PGroupID, MaterialID, ProductID, SaleMode);"
        dbUtil.sqlExecute(strSql, objCnn)

        ' ProductLevel pl has no join condition, so each recipe row is repeated once per inventory
        ' in groupOfInvID and tagged with that inventory in InventoryID. With "3,5", each recipe
        ' line appears twice. The receipt query later keeps only the copy whose InventoryID equals
        ' the transaction's StockInvID. Only StartDate is tested against dateTo here; EndDate is
        ' checked against each sale date later.
        If returnDataInTempTable = False Then
            strSql = "Insert MaterialProductComponentTemp" & reportID & "(PGroupID, MaterialID, StartDate, EndDate, ProductID, SaleMode, UseAmount, InventoryID) " & _
                     "Select pc.PGroupID, pc.MaterialID, pcg.StartDate, pcg.EndDate, p.ProductID, pc.SaleMode, " & _
                     "pc.MaterialAmount, pl.ProductLevelID From Products p, PComponentGroup pcg, ProductComponent pc, ProductLevel pl Where p.ProductID = pcg.ProductID AND pcg.PGroupID = pc.PGroupID AND pc.MaterialID = " & materialID & " AND " & _
                     " pcg.StartDate <= " & strDateTo & " AND ((p.ProductSet IN (0,3,12,14,15,16,-4,-6,-16,-17, -1)) OR (p.ProductSet = 7 AND pcg.SetGroupNo = -1)) AND " & _
                     " pl.ProductLevelID " & strGroupOfINV
            dbUtil.sqlExecute(strSql, objCnn)
        Else
            ' Does the same expansion, but for every material in StockcardSelectMaterial at once
            ' instead of a single materialID.
            strSql = "Insert MaterialProductComponentTemp" & reportID & "(PGroupID, MaterialID, StartDate, EndDate, ProductID, SaleMode, UseAmount, InventoryID) " & _
                     "Select pc.PGroupID, pc.MaterialID, pcg.StartDate, pcg.EndDate, p.ProductID, pc.SaleMode, " & _
                     "pc.MaterialAmount, pl.ProductLevelID From Products p, PComponentGroup pcg, ProductComponent pc, StockcardSelectMaterial" & reportID & " m, ProductLevel pl Where p.ProductID = pcg.ProductID AND pcg.PGroupID = pc.PGroupID AND pc.MaterialID = m.MaterialID AND " & _
                     " pcg.StartDate <= " & strDateTo & " AND ((p.ProductSet IN (0,3,12,14,15,16,-4,-6,-16,-17, -1)) OR (p.ProductSet = 7 AND pcg.SetGroupNo = -1)) AND " & _
                     " pl.ProductLevelID " & strGroupOfINV
            dbUtil.sqlExecute(strSql, objCnn)
        End If

        ' Expands set products (ProductSet 1) whose components are products already in the table,
        ' multiplying the component amount by the inner product's use. For example, a set using 2
        ' of product X, where X uses 0.5 of material M, gives 1.0 of M per set. The statement runs
        ' once, so the expansion goes one level deep.
        strSql = "Insert MaterialProductComponentTemp" & reportID & "(PGroupID, MaterialID, StartDate, EndDate, ProductID, SaleMode, UseAmount, InventoryID) " & _
                 "Select pc.PGroupID, mc.MaterialID, pcg.StartDate, pcg.EndDate, p.ProductID, pc.SaleMode, " & _
                 "(pc.MaterialAmount * mc.UseAmount), pl.ProductLevelID From Products p, PComponentGroup pcg, ProductComponent pc, MaterialProductComponentTemp" & reportID & " mc, ProductLevel pl Where p.ProductID = pcg.ProductID AND pcg.PGroupID = pc.PGroupID AND " & _
                 " p.ProductSet = " & 1 & " AND pcg.StartDate <= " & strDateTo & " AND" & _
                 " pc.MaterialID = mc.ProductID AND " & _
                 " pc.SaleMode = mc.SaleMode AND pl.ProductLevelID " & strGroupOfINV
        dbUtil.sqlExecute(strSql, objCnn)

        ' Reads the first ProgramPropertyValue row for property 108 whose KeyID is in the
        ' inventory list. Its value is the sale mode whose recipes stand in for sale modes that
        ' have no recipe of their own.
        strSql = "Select * From ProgramPropertyValue Where PropertyID = 108 AND KeyID " & strGroupOfINV
        vDTComponentSaleMode = dbUtil.List(strSql, objCnn)

        ' If there is no row, or the value is 0, the fallback sale mode is 1.
        If vDTComponentSaleMode.Rows.Count = 0 Then
            intMaxSaleMode = 1
        Else
            intMaxSaleMode = vDTComponentSaleMode.Rows(0).Item("KeyValue")
            If intMaxSaleMode = 0 Then intMaxSaleMode = 1
        End If

        ' Fills every other active sale mode from the fallback mode, one mode per pass of the
        ' loop.
        strSql = "Select SaleModeID From SaleMode Where Deleted = 0 AND SaleModeID <> " & intMaxSaleMode
        vDTComponentSaleMode = dbUtil.List(strSql, objCnn)
        For intComponentSaleMode = 0 To vDTComponentSaleMode.Rows.Count - 1
            ' Products that already have their own recipe in this sale mode must not get a copy,
            ' so their IDs are collected first. A product counts as having one if it has rows in
            ' the temp table or ProductComponent rows in the same component group.
            strSql = "Select Distinct ProductID From MaterialProductComponentTemp" & reportID & " Where SaleMode = " & vDTComponentSaleMode.Rows(intComponentSaleMode).Item("SaleModeID") & " UNION " & _
                     "Select Distinct pc.ProductID " & _
                     "From MaterialProductComponentTemp" & reportID & " mp, ProductComponent pc " & _
                     "Where mp.PGroupID = pc.PGroupID AND mp.ProductID = pc.ProductID AND pc.SaleMode = " & vDTComponentSaleMode.Rows(intComponentSaleMode).Item("SaleModeID")
            vDT = dbUtil.List(strSql, objCnn)
            strProductID = ""
            For intI = 0 To vDT.Rows.Count - 1
                strProductID = strProductID & vDT.Rows(intI).Item("ProductID") & ", "
            Next
            ' Cuts the trailing ", ", so "5, 9, " becomes "5, 9". An empty result becomes "-1", so
            ' the server never receives NOT IN () with an empty list.
            If strProductID <> "" Then
                strProductID = Mid(strProductID, 1, Len(strProductID) - 2)
            Else
                strProductID = "-1"
            End If
            ' Copies each fallback-mode row of the remaining products and relabels it with the
            ' current sale mode. For example, with fallback mode 1 and current mode 2, a product
            ' with only a mode-1 recipe gets the same rows again as mode 2. Sales in mode 2 then
            ' still consume materials.
            strSql = "Insert MaterialProductComponentTemp" & reportID & "(PGroupID, MaterialID, StartDate, EndDate, ProductID, SaleMode, UseAmount, InventoryID) " & _
                     "Select PGroupID, MaterialID, StartDate, EndDate, ProductID, " & _
                     vDTComponentSaleMode.Rows(intComponentSaleMode).Item("SaleModeID") & ", UseAmount, InventoryID " & _
                     "From MaterialProductComponentTemp" & reportID & " mp  " & _
                     "Where SaleMode = " & intMaxSaleMode & " AND ProductID NOT IN (" & strProductID & ") "
            dbUtil.sqlExecute(strSql, objCnn)
        Next

        strSql = "Drop Table If Exists ReceiptFromSaleDocumentTmp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        ' Holds one row per receipt and material, with the total material used and the times
        ' needed to place receipt and void lines.
        strSql = "Create Table If Not Exists ReceiptFromSaleDocumentTmp" & reportID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, TransactionStatusID tinyint NOT NULL, " & _
                 "  DocType int NOT NULL, ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " & _
                 "  SaleDate date NULL, ShopID int NOT NULL, CloseComputerID int NOT NULL, MaterialID int NOT NULL, UseAmount decimal(18,4) NOT NULL, " & _
                 "  UpdateDate datetime, VoidTime datetime); "
        dbUtil.sqlExecute(strSql, objCnn)
        ' Sums use amount times ordered quantity per transaction and material, so 3 items using
        ' 0.25 each give 0.75. A recipe counts only if it is valid on the sale date, its sale mode
        ' equals the line's, and its InventoryID equals the transaction's StockInvID. A
        ' transaction counts only with status 2 or 8, a nonzero ReceiptID, a sale date in the
        ' range and a shop in the inventory list. A line counts only if its order status and set
        ' type are in the listed values.
        strSql = "INSERT INTO ReceiptFromSaleDocumentTmp" & reportID & "(TransactionID, ComputerID, TransactionStatusID, DocType, ReceiptYear, " & _
                                 " ReceiptMonth, ReceiptID, SaleDate, ShopID, CloseComputerID, MaterialID, UseAmount, UpdateDate, VoidTime) " & _
                                  "Select od.TransactionID, ot.ComputerID, ot.TransactionStatusID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                                  " ot.SaleDate, ot.ShopID, ot.CloseComputerID, mp.MaterialID, Sum(mp.UseAmount * od.Amount), ot.UpdateDate, ot.VoidTime From OrderTransaction ot, OrderDetail od, MaterialProductComponentTemp" & reportID & " mp " & _
                                  "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND od.ProductID = mp.ProductID AND " & _
                                  " ot.SaleDate >= " & strDateFrom & " AND ot.SaleDate <= " & strDateTo & " AND ot.ShopID " & strGroupOfINV & " AND " & _
                                  " ot.TransactionStatusID IN (2,8) AND od.OrderStatusID IN (1,4,5) AND ot.ReceiptID <> 0 AND " & _
                                  " od.ProductSetType IN (0,3,-4,-6) AND od.SaleMode = mp.SaleMode AND ot.StockInvID = mp.InventoryID AND " & _
                                  " mp.StartDate <= ot.SaleDate AND (mp.EndDate Is NULL OR mp.EndDate >= ot.SaleDate) " & _
                                  "Group By ot.TransactionID, ot.ComputerID, ot.TransactionStatusID, ot.ReceiptYear, ot.ReceiptMonth, " & _
                                  " ot.ReceiptID, ot.SaleDate, ot.ShopID, ot.CloseComputerID, mp.MaterialID, ot.UpdateDate "
        dbUtil.sqlExecute(strSql, objCnn)
        ' Receipt lines get DocumentTypeID 20, the name 'Receipt', a negated MovementAmount and
        ' MovementInStock -1, so consumption lowers stock. The DocumentType row with language 1
        ' and ShopID 0 supplies the printed header.
        If returnDataInTempTable = True Then
            strSql = "Drop Table If Exists StockCardSaleDetailTemp" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "Create Table If Not Exists StockCardSaleDetailTemp" & reportID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, DocumentTypeID int, DocumentTypeHeader varchar(20),  " & _
                     " DocumentTypeName varchar(50), DocumentYear int NOT NULL, DocumentMonth tinyint NOT NULL, DocumentNumber int NOT NULL,  " & _
                     " SaleDate date NULL, ShopID int NOT NULL, MaterialID int, MovementAmount decimal(18,4) NOT NULL, MovementInStock tinyint,  " & _
                     " TransactionStatusID tinyint NOT NULL, UpdateDate datetime, VoidTime datetime); "
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "Insert INTO StockCardSaleDetailTemp" & reportID & "(TransactionID, ComputerID, DocumentTypeID, DocumentTypeHeader, DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, " & _
                     "SaleDate, ShopID, MaterialID, MovementAmount, MovementInStock, TransactionStatusID, UpdateDate, VoidTime) Select ot.TransactionID, ot.ComputerID, 20, dt.DocumentTypeHeader, 'Receipt', " & _
                     "ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID,  ot.SaleDate, ot.ShopID, ot.MaterialID, (-1 * ot.UseAmount), -1, ot.TransactionStatusID, ot.UpdateDate, ot.VoidTime From ReceiptFromSaleDocumentTmp" & reportID & " ot, DocumentType dt " & _
                     "Where ot.DocType = dt.DocumentTypeID AND dt.LangID = 1 AND dt.ShopID = 0 "

            ' fSystemType picks the DocumentType row that supplies the header. 0 uses the row with
            ' ComputerID 0 and any other value uses the row of the computer that closed the bill.
            ' Because this is an inner join, a receipt with no matching row is left out.
            If fSystemType = 0 Then
                'FoodCourt Case
                strSql = strSql & " AND dt.ComputerID = 0 "
            Else
                strSql = strSql & " AND dt.ComputerID = ot.CloseComputerID "
            End If
            dbUtil.sqlExecute(strSql, objCnn)

            'Void Sale Detail
            strSql = "Insert INTO StockCardSaleDetailTemp" & reportID & "(TransactionID, ComputerID, DocumentTypeID, DocumentTypeHeader, DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, " & _
                     "SaleDate, ShopID, MaterialID, MovementAmount, MovementInStock, TransactionStatusID, UpdateDate) Select TransactionID, ComputerID, 21, DocumentTypeHeader, 'Void Receipt', " & _
                     "DocumentYear, DocumentMonth,  DocumentNumber, SaleDate, ShopID, MaterialID, (-1 * MovementAmount), 1, TransactionStatusID, VoidTime From StockCardSaleDetailTemp" & reportID & _
                     " Where TransactionStatusID = 8 "
            ' For every status-8 receipt line already inserted, adds a line with DocumentTypeID
            ' 21, the name 'Void Receipt', the MovementAmount negated back and MovementInStock 1.
            ' VoidTime is stored in UpdateDate. A voided receipt of -0.75 therefore gets a +0.75
            ' line, nets to zero, and its void sorts by its own time.
            dbUtil.sqlExecute(strSql, objCnn)
            ' In temp-table mode the data comes back only through StockCardSaleDetailTemp.
            ' dtSaleDetail is set to a new empty table so the caller never receives Nothing.
            dtSaleDetail = New DataTable
        Else
            ' Returns receipt rows with the document header and the sale date split into year,
            ' month and day columns.
            strSql = "Select ot.*, dt.DocumentTypeHeader, Year(SaleDate) as YearSaleDate, Month(SaleDate) as MonthSaleDate, Day(SaleDate) as DaySaleDate From ReceiptFromSaleDocumentTmp" & reportID & " ot, DocumentType dt " & _
                     "Where ot.DocType = dt.DocumentTypeID AND dt.LangID = 1 AND dt.ShopID = 0 "

            If fSystemType = 0 Then
                'FoodCourt Case
                strSql = strSql & " AND dt.ComputerID = 0 "
            Else
                strSql = strSql & " AND dt.ComputerID = ot.CloseComputerID "
            End If
            ' Sorts by sale date, then header, then receipt year, month and number, so receipts
            ' print in document-number order within each day.
            strSql = strSql & "Order By ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "
            dtSaleDetail = dbUtil.List(strSql, objCnn)
        End If

        ' Both working tables are dropped in either mode; in temp-table mode only
        ' StockCardSaleDetailTemp remains for the caller.
        strSql = "Drop Table If Exists ReceiptFromSaleDocumentTmp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists MaterialProductComponentTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        Return 0
    End Function
    ''' <summary>
    ''' Prepares all per-report tables of a stock card. These are the ordered material selection in
    ''' StockcardSelectMaterial, the units per material in StockSelectMaterialUnit and the report
    ''' columns in StockcardDocumentTypeGroup. Unless skipCalculateStockInitAndAmount is True, it
    ''' also builds opening balances in StockcardInitAmount and movements in StockcardView, whose
    ''' layout depends on viewSummaryStockCardType. HasMovement ends as 1 for each selected material
    ''' with a row in StockcardView. The reader functions query these tables by reportID. Always
    ''' returns 0.
    ''' </summary>
    Public Shared Function CreateStockcardSummaryTempTable(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal stockCardGroupingType As Integer, _
                ByVal displayStockForm As Integer, _
                ByVal listMaterialBy As Integer, _
                ByVal stockCounTypeID As Integer, _
                ByVal viewSummaryStockCardType As ViewStockCardType, _
                ByVal groupOfInvID As String, _
                ByVal dateFrom As Date, _
                ByVal dateTo As Date, _
                ByVal groupID As Integer, _
                ByVal deptID As Integer, _
                ByVal materialCode As String, _
                ByVal includeMaterialInStockCountDocID As Integer, _
                ByVal includeMaterialInStockCountDocShopID As Integer, _
                ByVal langID As Integer, _
                ByVal reportID As String, _
                ByVal viewOnlyHasMovement As Boolean, _
                ByVal orderType As Integer, _
                ByVal orderGroup As Integer, _
                ByVal orderDept As Integer, _
                ByVal orderMaterial As Integer, _
                ByVal selectMaterialFromTableName As String, _
                ByVal skipCalculateStockInitAndAmount As Boolean) As Integer
        Dim vDT As DataTable
        Dim intI, intSettingGroupID As Integer
        Dim strSql, strGroupSql, strInsert, strStockMaterial As String
        Dim strOrderingGroup, strJoinStockCountTypeID, strTableName, strMaterialInDoc, strMaterialCode() As String
        Dim strCurrentDate, strStockBetweenDate, strGroupOfINV, strGrouping, strHaving As String


        ' strGroupOfINV is a ready AND clause on d.ProductLevelID, so it is only appended to
        ' queries that alias Document as d. An empty groupOfInvID means no inventory filter in
        ' those queries. Other statements below put groupOfInvID straight into IN (...).
        If groupOfInvID <> "" Then
            If InStr(groupOfInvID, ",", CompareMethod.Binary) = 0 Then
                strGroupOfINV = " AND d.ProductLevelID = " & groupOfInvID
            Else
                strGroupOfINV = " AND d.ProductLevelID IN (" & groupOfInvID & ")"
            End If
        Else
            strGroupOfINV = " "
        End If
        ' -1 means no filter for groupID and deptID, and a department wins when both are given.
        ' groupID 4 with deptID -1 filters group 4; groupID 4 with deptID 9 filters department 9
        ' only.
        If groupID <> -1 And deptID = -1 Then
            strGrouping = " AND mg.MaterialGroupID = " & groupID
        ElseIf deptID <> -1 Then
            strGrouping = " AND md.MaterialDeptID = " & deptID
        Else
            strGrouping = " "
        End If

        ' Codes are prefix matches. One code gives a single LIKE. A comma list gives an OR of
        ' LIKEs, and Mid drops the last "OR ". For "A1,B2" the clause becomes AND (
        ' (m.MaterialCode Like 'A1%') OR (m.MaterialCode Like 'B2%') ). strGrouping is appended
        ' only in the four listing queries on mg, md and m below. The preselected-table path and
        ' the insert of stock-count document materials do not use it.
        If materialCode <> "" Then
            strMaterialCode = Split(materialCode, ",")
            If strMaterialCode.Length <= 1 Then
                strGrouping = strGrouping & " AND m.MaterialCode Like '" & ReplaceSuitableStringForSQL(materialCode) & "%' "
            Else
                strHaving = ""
                For intI = 0 To strMaterialCode.Length - 1
                    strHaving = strHaving & " (m.MaterialCode Like '" & ReplaceSuitableStringForSQL(strMaterialCode(intI)) & "%') OR "
                Next
                If strHaving <> "" Then
                    strGrouping = strGrouping & " AND (" & Mid(strHaving, 1, Len(strHaving) - 3) & ") "
                End If
            End If
        End If

        'Insert Data To Temp Material Ordering Table
        CreateAndInsertDataInMaterialOrderingTempTable(dbUtil, objCnn, reportID, stockCardGroupingType, orderGroup, orderDept, orderMaterial)

        ' The ordering tables are built just before this and must exist before the listing inserts
        ' run. orderType 0 sorts by group, then department, then material position; any other
        ' value sorts by material position alone. The report-grouping branch replaces this clause
        ' with its own, because its aliases point at different tables.
        Select Case orderType
            Case 0  '0 For ordering by group.
                strOrderingGroup = " Order by smg.MaterialGroupOrdering, smd.MaterialDeptOrdering, sm.MaterialOrdering "
            Case 1
                strOrderingGroup = " Order by sm.MaterialOrdering "
            Case Else
                strOrderingGroup = " Order by sm.MaterialOrdering "
        End Select

        ' The AUTO_INCREMENT MaterialOrdering stores each material's position as it is inserted.
        ' The listing inserts' ORDER BY therefore becomes the report order that the reader
        ' functions sort on. HasMovement starts at 0 and is set after movements are loaded.
        strSql = "Drop Table If Exists StockcardSelectMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists StockcardSelectMaterial" & reportID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialGroupID int NOT NULL, " & _
                 " MaterialGroupCode varchar(50) NULL, MaterialGroupName varchar(200) NULL,  MaterialDeptID int NOT NULL, MaterialDeptCode varchar(50) NULL, MaterialDeptName varchar(200) NULL, " & _
                 " MaterialID int NOT NULL, MaterialCode varchar(50) NULL, MaterialName varchar(200) NULL,  Deleted tinyint NOT NULL, HasMovement tinyint NOT NULL, UnitSmallID int NOT NULL) CHARSET=UTF8 ; "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "ALTER TABLE StockcardSelectMaterial" & reportID & " ADD INDEX  StockcardSelectMaterial" & reportID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSql, objCnn)

        ' strMaterialInDoc collects materials that appear in the stock-count document being edited
        ' (DocDetailTemp) but are missing from the chosen stock list, so they can be appended to
        ' the selection. It is filled only when no preselected table is given, both document IDs
        ' are positive and listMaterialBy is not LISTMATERIAL_ALL.
        strMaterialInDoc = ""
        If selectMaterialFromTableName = "" Then
            If includeMaterialInStockCountDocID > 0 And includeMaterialInStockCountDocShopID > 0 Then
                Select Case listMaterialBy
                    Case GlobalVariable.LISTMATERIAL_ALL 'List material from all materials
                    Case Else
                        If listMaterialBy = GlobalVariable.LISTMATERIAL_DAILYSTOCK Then
                            'All daily stock
                            strTableName = "DailyStockMaterial msm"
                            strJoinStockCountTypeID = ""
                        ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_WEEKYSTOCK Then
                            'All weekly stock
                            strTableName = "WeeklyStockMaterial msm"
                            strJoinStockCountTypeID = ""
                        ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK Then
                            'All monthly stock
                            strTableName = "MonthlyStockMaterial msm"
                            strJoinStockCountTypeID = ""
                        Else
                            strTableName = "StockCountMaterial msm"
                            strJoinStockCountTypeID = " AND msm.StockCountTypeID = " & stockCounTypeID & " "
                        End If
                        ' The LEFT OUTER JOIN with msm.MaterialID IS NULL keeps only the document
                        ' lines that have no row in the stock-list table for these inventories
                        ' (and, for StockCountMaterial, for this count type).
                        strSql = "Select Distinct dd.ProductID as MaterialID " & _
                                 "From DocDetailTemp dd LEFT OUTER JOIN " & strTableName & " ON dd.ProductID = msm.MaterialID AND  " & _
                                    " msm.ProductLevelID In (" & groupOfInvID & ") " & strJoinStockCountTypeID & _
                                "Where dd.DocumentID = " & includeMaterialInStockCountDocID & _
                                " AND dd.ShopID = " & includeMaterialInStockCountDocShopID & " AND " & _
                                " msm.MaterialID IS NULL "
                        vDT = dbUtil.List(strSql, objCnn)
                        ' Joins the IDs as "id, id, " and then removes the last two characters.
                        If vDT.Rows.Count <> 0 Then
                            For intI = 0 To vDT.Rows.Count - 1
                                strMaterialInDoc = strMaterialInDoc & vDT.Rows(intI).Item("MaterialID") & ", "
                            Next
                            strMaterialInDoc = Mid(strMaterialInDoc, 1, Len(strMaterialInDoc) - 2)
                        End If
                End Select
            End If
            ' Chooses the material-listing insert by grouping type and list source. The chosen
            ' statement runs once, right after this block.
            Select Case stockCardGroupingType
                Case VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB
                    'Material
                    Select Case listMaterialBy
                        ' Selects every non-deleted material joined to its group, its department
                        ' and the three ordering tables. The ordering tables hold only non-deleted
                        ' groups and departments, so materials under deleted ones are left out.
                        Case GlobalVariable.LISTMATERIAL_ALL
                            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                                     " m.Deleted, 0, m.UnitSmallID From MaterialGroup mg, MaterialDept md, Materials m, StockMaterialGroupOrdering" & reportID & " smg, " & _
                                     " StockMaterialDeptOrdering" & reportID & " smd, StockMaterialOrdering" & reportID & " sm Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                                     " m.Deleted = 0 AND mg.MaterialGroupID = smg.MaterialGroupID AND " & _
                                     " md.MaterialDeptID = smd.MaterialDeptID AND m.MaterialID = sm.MaterialID " & strGrouping & strOrderingGroup
                        ' Limits the list to materials on the daily, weekly or monthly stock list,
                        ' or on the stock-count list of stockCounTypeID, for any inventory in
                        ' groupOfInvID. Distinct keeps one row per material when several
                        ' inventories list it.
                        Case Else
                            If listMaterialBy = GlobalVariable.LISTMATERIAL_DAILYSTOCK Then
                                'All daily stock
                                strTableName = "DailyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_WEEKYSTOCK Then
                                'All weekly stock
                                strTableName = "WeeklyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK Then
                                'All monthly stock
                                strTableName = "MonthlyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            Else
                                strTableName = "StockCountMaterial msm"
                                strJoinStockCountTypeID = " AND msm.StockCountTypeID = " & stockCounTypeID & " "
                            End If
                            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                                     " m.Deleted, 0, m.UnitSmallID From MaterialGroup mg, MaterialDept md, Materials m, " & strTableName & ", " & _
                                     " StockMaterialGroupOrdering" & reportID & " smg, StockMaterialDeptOrdering" & reportID & " smd, " & _
                                     " StockMaterialOrdering" & reportID & " sm Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                                     " m.Deleted = 0 AND mg.MaterialGroupID = smg.MaterialGroupID AND " & _
                                     " md.MaterialDeptID = smd.MaterialDeptID AND m.MaterialID = sm.MaterialID AND " & _
                                     " m.MaterialID = msm.MaterialID AND msm.ProductLevelID In (" & groupOfInvID & ") " & strGrouping & strJoinStockCountTypeID & strOrderingGroup
                    End Select
                ' Here mg and md are the ordering tables, which carry the report group and
                ' department labels, while smd is the real MaterialDept. Materials are matched to
                ' report departments by MaterialDeptCode. The ORDER BY always follows group,
                ' department and material position, whatever orderType is.
                Case VIEWSTOCKTYPE_GROUPBYMATERIALREPORTMATERIALGROUPING
                    strOrderingGroup = " Order by mg.MaterialGroupOrdering, md.MaterialDeptOrdering, sm.MaterialOrdering "
                    Select Case listMaterialBy
                        Case GlobalVariable.LISTMATERIAL_ALL
                            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                                     " m.Deleted, 0, m.UnitSmallID From MaterialDept smd, Materials m, StockMaterialGroupOrdering" & reportID & " mg, " & _
                                     " StockMaterialDeptOrdering" & reportID & " md, StockMaterialOrdering" & reportID & " sm Where smd.MaterialDeptID = m.MaterialDeptID AND " & _
                                     " m.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID AND " & _
                                     " md.MaterialDeptCode = smd.MaterialDeptCode AND m.MaterialID = sm.MaterialID " & strGrouping & strOrderingGroup
                        Case Else
                            If listMaterialBy = GlobalVariable.LISTMATERIAL_DAILYSTOCK Then
                                'All daily stock
                                strTableName = "DailyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_WEEKYSTOCK Then
                                'All weekly stock
                                strTableName = "WeeklyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            ElseIf listMaterialBy = GlobalVariable.LISTMATERIAL_MONTHLYSTOCK Then
                                'All monthly stock
                                strTableName = "MonthlyStockMaterial msm"
                                strJoinStockCountTypeID = ""
                            Else
                                strTableName = "StockCountMaterial msm"
                                strJoinStockCountTypeID = " AND msm.StockCountTypeID = " & stockCounTypeID & " "
                            End If
                            ' Uses the same report-grouping join, limited to the chosen stock list
                            ' for the listed inventories, with Distinct for materials that several
                            ' inventories list.
                            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                                     " m.Deleted, 0, m.UnitSmallID From MaterialDept smd, Materials m, " & strTableName & ", " & _
                                     " StockMaterialGroupOrdering" & reportID & " mg, StockMaterialDeptOrdering" & reportID & " md, " & _
                                     " StockMaterialOrdering" & reportID & " sm Where smd.MaterialDeptID = m.MaterialDeptID AND " & _
                                     " m.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID AND " & _
                                     " md.MaterialDeptCode = smd.MaterialDeptCode AND m.MaterialID = sm.MaterialID AND " & _
                                     " m.MaterialID = msm.MaterialID AND msm.ProductLevelID IN (" & groupOfInvID & ") " & strGrouping & strJoinStockCountTypeID & strOrderingGroup
                    End Select
                Case Else
            End Select
        Else
            'Define listing material from after stock counting selecting materials.
            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                     " m.Deleted, 0, m.UnitSmallID From MaterialGroup mg, MaterialDept md, Materials m, " & selectMaterialFromTableName & " msm, " & _
                     " StockMaterialGroupOrdering" & reportID & " smg, StockMaterialDeptOrdering" & reportID & " smd, " & _
                     " StockMaterialOrdering" & reportID & " sm Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                     " m.Deleted = 0 AND mg.MaterialGroupID = smg.MaterialGroupID AND " & _
                     " md.MaterialDeptID = smd.MaterialDeptID AND m.MaterialID = sm.MaterialID AND " & _
                     " m.MaterialID = msm.MaterialID " & _
                     strOrderingGroup
        End If
        ' Runs whichever listing insert was chosen. The preselected-table path joins the given
        ' table by MaterialID and uses the database group and department joins, with no code,
        ' group or department filter. The GH comparison calls this path with its own material
        ' table.
        dbUtil.sqlExecute(strSql, objCnn)

        ' Stock-count document materials are inserted after the main list, so their
        ' MaterialOrdering numbers come after every listed material. They appear at the end of the
        ' report, sorted among themselves by the same clause.
        If strMaterialInDoc <> "" Then
            strSql = "Insert INTO StockcardSelectMaterial" & reportID & "(MaterialGroupID, MaterialGroupCode, " & _
                     " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " & _
                     " MaterialName, Deleted, HasMovement, UnitSmallID) Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                     " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " & _
                     " m.Deleted, 0, m.UnitSmallID From MaterialGroup mg, MaterialDept md, Materials m, StockMaterialGroupOrdering" & reportID & " smg, " & _
                     " StockMaterialDeptOrdering" & reportID & " smd, StockMaterialOrdering" & reportID & " sm Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                     " m.Deleted = 0 AND mg.MaterialGroupID = smg.MaterialGroupID AND " & _
                     " md.MaterialDeptID = smd.MaterialDeptID AND m.MaterialID = sm.MaterialID AND" & _
                     " m.MaterialID IN (" & strMaterialInDoc & ")  " & _
                      strOrderingGroup
            dbUtil.sqlExecute(strSql, objCnn)
        End If
        ' From here on, the report order exists only in StockcardSelectMaterial.MaterialOrdering.
        DropMaterialOrderingTempTable(dbUtil, objCnn, reportID)

        ' Holds the unit rows for each selected material. Configured monthly-stock units go in
        ' first, and the remaining materials fall back to all ratios of their small unit.
        strSql = "Drop Table If Exists StockSelectMaterialUnit" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists StockSelectMaterialUnit" & reportID & " (MaterialID int NOT NULL, UnitSmallName varchar(50), UnitLargeName varchar(50), " & _
                 " UnitSmallRatio decimal(18,4), UnitLargeRatio decimal(18,4), UnitSmallID int NOT NULL, UnitLargeID int NOT NULL,IsDefault tinyint default '0'); "
        dbUtil.sqlExecute(strSql, objCnn)

        'Insert DocumentTypeGroup Data For Stock Ending Column
        strSql = "Drop Table If Exists StockcardDocumentTypeGroup" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists StockcardDocumentTypeGroup" & reportID & "(DocumentTypeGroupID int NOT NULL, ActualCost tinyint NOT NULL, Ordering int NOT NULL);"
        dbUtil.sqlExecute(strSql, objCnn)
        ' Copies every document-type group with Ordering multiplied by 10, which leaves room to
        ' slot an extra column right after a group. A group with Ordering 3 becomes 30, and a
        ' column added with Ordering 31 follows it. Groups with Ordering -1 become -10 and stay
        ' outside the Ordering >= 0 columns.
        strSql = "Insert INTO StockcardDocumentTypeGroup" & reportID & "(DocumentTypeGroupID, ActualCost, Ordering) Select DocumentTypeGroupID, ActualCost, (Ordering * 10) " & _
                 "From DocumentTypeGroup "
        dbUtil.sqlExecute(strSql, objCnn)

        ' For STOCKCARDFORM_DOROFORM, the group of the DOCUMENTTYPE_ROTRANSFERBAKERY_TELRALIX and
        ' DOCUMENTTYPE_ROTRANSFER types gets a second column with the negated group ID and
        ' Ordering times 10 plus 1. This places it right after the original group, and only the
        ' first matching group is used. Movements are moved into that column later by negating the
        ' IDs of those documents when FromInvID is above 1.
        If displayStockForm = STOCKCARDFORM_DOROFORM Then
            'Insert Sale stock column
            strSql = "Select Distinct dtg.DocumentTypeGroupID, dtg.ActualCost, dtg.Ordering From DocumentTypeGroup dtg, DocumentTypeGroupValue dtv " & _
                      "Where dtv.DocumentTypeID IN (" & DOCUMENTTYPE_ROTRANSFERBAKERY_TELRALIX & ", " & DOCUMENTTYPE_ROTRANSFER & ") AND " & _
                      " dtg.DocumentTypeGroupID = dtv.DocumentTypeGroupID "
            vDT = dbUtil.List(strSql, objCnn)
            If vDT.Rows.Count <> 0 Then
                strSql = "Insert INTO StockcardDocumentTypeGroup" & reportID & "(DocumentTypeGroupID, ActualCost, Ordering) " & _
                         "VALUES((-1 * " & vDT.Rows(0).Item("DocumentTypeGroupID") & "), " & vDT.Rows(0).Item("ActualCost") & ", (" & vDT.Rows(0).Item("Ordering") & " * 10) +1); "
                dbUtil.sqlExecute(strSql, objCnn)
            End If
        End If

        ' Group -99 collects document types that belong to no group, since the movement queries
        ' map a missing group to -99. Ordering 1000 places it after every copied group.
        strSql = "Insert INTO StockcardDocumentTypeGroup" & reportID & "(DocumentTypeGroupID, ActualCost, Ordering) VALUES(-99, 1, 1000); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Unit settings are always read from setting group 1 here.
        intSettingGroupID = 1
        ' Finds materials whose monthly-stock unit setting in group 1 still uses the material's
        ' current small unit. These materials get their configured large units instead of all
        ' ratios.
        strSql = "Select Distinct m.MaterialID From StockcardSelectMaterial" & reportID & " m, MaterialDocumentTypeUnitSetting md Where m.MaterialID = md.MaterialID AND" & _
                 " md.SettingGroupID = " & intSettingGroupID & " AND " & _
                 " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND m.UnitSmallID = md.UnitSmallID "
        vDT = dbUtil.List(strSql, objCnn)
        strStockMaterial = ""
        For intI = 0 To vDT.Rows.Count - 1
            strStockMaterial = strStockMaterial & vDT.Rows(intI).Item("MaterialID") & ", "
        Next

        ' Trims the list like the others. When it is empty it becomes "-1", so the NOT IN below
        ' stays valid SQL.
        If strStockMaterial <> "" Then
            strStockMaterial = Mid(strStockMaterial, 1, Len(strStockMaterial) - 2)
            strSql = "Insert INTO StockSelectMaterialUnit" & reportID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                     " UnitSmallRatio, UnitLargeRatio, UnitSmallID, UnitLargeID, IsDefault)  Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                     " ur.UnitSmallID, ur.UnitLargeID, md.IsDefault From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur Where md.MaterialID IN (" & _
                      strStockMaterial & ") AND md.SettingGroupID = " & intSettingGroupID & " AND " & _
                     " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND ul.UnitLargeID = md.SelectUnitLargeID AND " & _
                     " us.UnitSmallID = md.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND " & _
                     " ur.UnitLargeID = ul.UnitLargeID "
            dbUtil.sqlExecute(strSql, objCnn)
        Else
            strStockMaterial = "-1"
        End If

        ' Every other selected material gets one row per non-deleted ratio of its small unit, with
        ' IsDefault 0. StockcardMaterialUnit later keeps only the first row per material.
        strSql = "Insert INTO StockSelectMaterialUnit" & reportID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                 " UnitSmallRatio, UnitLargeRatio, UnitSmallID, UnitLargeID, IsDefault)  Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                 " ur.UnitSmallID, ur.UnitLargeID, 0 From StockcardSelectMaterial" & reportID & " m, UnitSmall us, UnitLarge ul, UnitRatio ur Where m.MaterialID NOT IN (" & _
                  strStockMaterial & ") AND m.UnitSmallID = us.UnitSmallID AND " & _
                 " ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID "
        dbUtil.sqlExecute(strSql, objCnn)

        ' The GH comparison passes True because it needs only the selection, unit and column
        ' tables and computes its own balances and movements.
        If skipCalculateStockInitAndAmount = False Then
            strSql = "Drop Table If Exists StockcardInitAmount" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            ' Holds one opening balance per material at dateFrom, in small units. A material
            ' missing here had no opening documents and reads as NULL in StockcardInitAmount.
            strSql = "Create Table If Not Exists StockcardInitAmount" & reportID & " (MaterialID int NOT NULL, InitAmount decimal(18,4)); "
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "ALTER TABLE StockcardInitAmount" & reportID & " ADD INDEX  StockcardInitAmount" & reportID & "Index (MaterialID);"
            dbUtil.sqlExecute(strSql, objCnn)

            ' When dateFrom is not the first of the month, the balance is the signed sum of all
            ' approved documents from the first of that month up to, but not including, dateFrom.
            ' For dateFrom on the 17th the window runs from the 1st to the 16th.
            If dateFrom.Day <> 1 Then
                'This is for backtodate
                strCurrentDate = FormatDateForMySQL(dateFrom.AddDays(1 - dateFrom.Day))
                strStockBetweenDate = FormatDateForMySQL(dateFrom)
                strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Create Table If Not Exists StockcardDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, MovementInStock int NOT NULL); "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "ALTER TABLE StockcardDocument" & reportID & " ADD INDEX StockcardDocument" & reportID & "Index (DocumentID, ShopID);"
                dbUtil.sqlExecute(strSql, objCnn)

                ' Collects the window's documents with their stock sign. The inventory filter uses
                ' strGroupOfINV, so an empty groupOfInvID takes every inventory.
                strSql = "Insert INTO StockcardDocument" & reportID & "(DocumentID, ShopID, MovementInStock) " & _
                         "Select d.DocumentID, d.ShopID, dt.MovementInStock From Document d, DocumentType dt Where d.DocumentDate >= " & strCurrentDate & " AND " & _
                         " d.DocumentDate < " & strStockBetweenDate & " AND d.DocumentStatus = 2 AND dt.ComputerID = 0 AND " & _
                         " d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND dt.LangID = " & langID & strGroupOfINV
                dbUtil.sqlExecute(strSql, objCnn)
                ' Adds up MovementInStock times UnitSmallAmount for each selected material.
                strSql = "Insert INTO StockcardInitAmount" & reportID & " Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) From StockcardDocument" & reportID & _
                         " d, DocDetail dd, " & " StockcardSelectMaterial" & reportID & " sv Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                         " dd.ProductID = sv.MaterialID Group by dd.ProductID "
                dbUtil.sqlExecute(strSql, objCnn)
                strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
                dbUtil.sqlExecute(strSql, objCnn)
            Else
                strCurrentDate = FormatDateForMySQL(dateFrom)
                ' On the first of the month, the balance is the plain UnitSmallAmount of approved
                ' type 10 documents dated that day, without applying the MovementInStock sign.
                strSql = "Insert INTO StockcardInitAmount" & reportID & " Select dd.ProductID, Sum(UnitSmallAmount) From Document d, DocDetail dd, StockcardSelectMaterial" & reportID & " sv " & _
                         "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = sv.MaterialID AND " & _
                         " d.ProductLevelID IN (" & groupOfInvID & ") AND d.DocumentTypeID = 10 AND " & _
                         " d.DocumentDate = " & strCurrentDate & " AND d.DocumentStatus = 2 Group by dd.ProductID "
                dbUtil.sqlExecute(strSql, objCnn)
            End If
            ' The movement window runs from dateFrom up to the day after dateTo, exclusive, so the
            ' whole of dateTo is included. dateTo on the 31st gives DocumentDate earlier than the
            ' 1st of the next month.
            strCurrentDate = FormatDateForMySQL(dateFrom)
            strStockBetweenDate = FormatDateForMySQL(dateTo.AddDays(1))

            ' StockcardView is dropped here so it is rebuilt with the layout of the view type
            ' requested now.
            strSql = "Drop Table If Exists StockcardView" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            Select Case viewSummaryStockCardType
                ' Summary views keep totals per material and document-type group instead of single
                ' documents.
                Case ViewStockCardType.Summary, ViewStockCardType.SummaryMaterialForEachDate
                    'Insert Value Into Stock Card Select Table
                    'Create Document Table
                    strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
                    dbUtil.sqlExecute(strSql, objCnn)

                    strSql = "Create Table If Not Exists StockcardDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & _
                             " FromInvID int NOT NULL, DocumentDate date NULL); "
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "ALTER TABLE StockcardDocument" & reportID & " ADD INDEX StockcardDocument" & reportID & "Index (ShopID, DocumentTypeID);"
                    dbUtil.sqlExecute(strSql, objCnn)

                    ' Takes the approved documents in the window for the listed inventories. The
                    ' document type and group are attached in the next step.
                    strSql = "Insert INTO StockcardDocument" & reportID & "(DocumentID, ShopID, DocumentTypeID, " & _
                             "FromInvID, DocumentDate) Select d.DocumentID, d.ShopID, d.DocumentTypeID, d.FromInvID, d.DocumentDate " & _
                             "From Document d Where d.DocumentDate >= " & strCurrentDate & " AND " & _
                             "d.DocumentDate < " & strStockBetweenDate & " AND " & _
                             " d.DocumentStatus = 2 " & strGroupOfINV
                    dbUtil.sqlExecute(strSql, objCnn)

                    strSql = "Drop Table If Exists StockcardSelectDocument" & reportID & ";"
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "Create Table If Not Exists StockcardSelectDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeGroupID int NOT NULL, " & _
                             " DocumentTypeID int NOT NULL, FromInvID int NOT NULL, MovementInStock int NOT NULL, DocumentDate date NULL); "
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "ALTER TABLE StockcardSelectDocument" & reportID & " ADD INDEX StockcardSelectDocument" & reportID & "Index (DocumentID, ShopID);"
                    dbUtil.sqlExecute(strSql, objCnn)

                    ' Gives each document its group, or -99 when its type has no group. Types with
                    ' MovementInStock 0 and DOCUMENTTYPE_TRANSFERSTOCK are left out. The LEFT JOIN
                    ' returns one row per group a type belongs to, so a type listed in two groups
                    ' counts in both.
                    strSql = "Insert INTO StockcardSelectDocument" & reportID & "(DocumentID, ShopID, DocumentTypeGroupID, " & _
                             " DocumentTypeID, FromInvID, MovementInStock, DocumentDate) Select d.DocumentID, d.ShopID, IF (dtg.DocumentTypeGroupID IS NULL, -99, dtg.DocumentTypeGroupID), " & _
                             " d.DocumentTypeID, d.FromInvID, dt.MovementInStock, d.DocumentDate From StockcardDocument" & reportID & " d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                             " d.ShopID = dt.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 LEFT OUTER JOIN DocumentTypeGroupValue dtg ON dtg.DocumentTypeID = dt.DocumentTypeID Where dt.MovementInStock <> 0 AND" & _
                             " dt.DocumentTypeID NOT IN (" & DOCUMENTTYPE_TRANSFERSTOCK & ") "
                    dbUtil.sqlExecute(strSql, objCnn)

                    If displayStockForm = STOCKCARDFORM_DOROFORM Then
                        'Prepare to insert sale data
                        strSql = "Update StockcardSelectDocument" & reportID & " Set DocumentTypeGroupID = (DocumentTypeGroupID * -1)," & _
                                 " DocumentTypeID = (DocumentTypeID * -1) Where DocumentTypeID IN (" & DOCUMENTTYPE_ROTRANSFERBAKERY_TELRALIX & ", " & DOCUMENTTYPE_ROTRANSFER & ") AND " & _
                                 " FromInvID > 1 "
                        ' Moves the transfer documents with FromInvID above 1 into the extra DORO
                        ' column by negating both their group ID and type ID. This matches the
                        ' negated group inserted into StockcardDocumentTypeGroup.
                        dbUtil.sqlExecute(strSql, objCnn)
                    End If

                    ' For SummaryMaterialForEachDate the totals are also split by document date.
                    ' strStockBetweenDate and strStockMaterial are reused here as SQL fragments,
                    ' not as a date or an ID list. All four fragments are empty for the plain
                    ' summary.
                    If viewSummaryStockCardType = ViewStockCardType.SummaryMaterialForEachDate Then
                        strInsert = ", DocumentDate date NULL"
                        strStockBetweenDate = ", DocumentDate"
                        strGroupSql = ", d.DocumentDate "
                        strStockMaterial = ", d.DocumentDate "
                    Else
                        strInsert = ""
                        strStockBetweenDate = ""
                        strGroupSql = ""
                        strStockMaterial = ""
                    End If

                    'Get Amount of Material Each Document Type 
                    strSql = "Create Table If Not Exists StockcardView" & reportID & " (MaterialID int NOT NULL, MovementAmount decimal(18,4), DocumentTypeGroupID int NOT NULL" & strInsert & "); "
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "ALTER TABLE StockcardView" & reportID & " ADD INDEX StockcardView" & reportID & "Index (MaterialID, DocumentTypeGroupID" & strStockBetweenDate & ");"
                    dbUtil.sqlExecute(strSql, objCnn)

                    ' Sums MovementInStock times UnitSmallAmount per material and group, and per
                    ' date when that split is requested. Two receipts of 10 and 4 in one group
                    ' give 14 for that cell.
                    strSql = "Insert INTO StockcardView" & reportID & "(MaterialID, MovementAmount, DocumentTypeGroupID" & strStockBetweenDate & ") Select dd.ProductID, Sum(d.MovementInStock * UnitSmallAmount), d.DocumentTypeGroupID " & strGroupSql & " From StockcardSelectDocument" & reportID & _
                             " d, DocDetail dd," & " StockcardSelectMaterial" & reportID & " sv Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND" & _
                             " dd.ProductID = sv.MaterialID Group by dd.ProductID, d.DocumentTypeGroupID " & strStockMaterial & " "
                    dbUtil.sqlExecute(strSql, objCnn)
                ' Detail views keep one row per document line, with document number, template code
                ' and times, so movements can be listed in order.
                Case Else
                    'Insert Value Into Stock Card Select Table
                    'Create Document Table
                    strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "Create Table If Not Exists StockcardDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & _
                             " DocumentTypeHeader varchar(50) NULL, DocumentTypeName varchar(100) NULL, " & _
                             " DocumentYear int NOT NULL, DocumentMonth int NOT NULL, DocumentNumber int NOT NULL, TemplateCode varchar(50) NULL, " & _
                             " DocumentDate date NULL, ProductLevelID int NOT NULL, ToInvID int NOT NULL, " & _
                             " FromInvID int NOT NULL, MovementInStock int NOT NULL, ApproveDate DateTime, UpdateDate DateTime); "
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "ALTER TABLE StockcardDocument" & reportID & " ADD INDEX StockcardDocument" & reportID & "Index (DocumentID, ShopID);"
                    dbUtil.sqlExecute(strSql, objCnn)

                    ' ApproveDate falls back to UpdateDate when it is empty. The UpdateDate column
                    ' takes the approval time when ReceiveBy is nonzero and the update time
                    ' otherwise, and StockcardMovementInOutDetail sorts on both. The template join
                    ' is outer, so documents without a template keep a NULL TemplateCode.
                    strSql = "Insert INTO StockcardDocument" & reportID & "(DocumentID, ShopID, DocumentTypeID, " & _
                             " DocumentTypeHeader, DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, " & _
                             " DocumentDate, ProductLevelID, ToInvID, FromInvID, MovementInStock, ApproveDate, UpdateDate) " & _
                             "Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.DocumentTypeHeader, dt.DocumentTypeName, " & _
                             " d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dp.TemplateCode, d.DocumentDate, " & _
                             " d.ProductLevelID, d.ToInvID, d.FromInvID, dt.MovementInStock, IF (d.ApproveDate IS NULL, d.UpdateDate, d.ApproveDate) as ApproveDate, " & _
                             " IF (d.ReceiveBy <> 0, d.ApproveDate, d.UpdateDate) as UpdateDate From Document d " & _
                             "INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND " & _
                             " dt.LangID = " & langID & " AND dt.ComputerID = 0 " & _
                             " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                             "Where d.DocumentDate >= " & strCurrentDate & " AND d.DocumentDate < " & strStockBetweenDate & " AND " & _
                             " d.DocumentStatus = 2 AND dt.MovementInStock <> 0 AND" & _
                             " d.DocumentTypeID NOT IN (" & DOCUMENTTYPE_TRANSFERSTOCK & ") " & strGroupOfINV
                    dbUtil.sqlExecute(strSql, objCnn)

                    'Insert All Document
                    strSql = "Create Table If Not Exists StockcardView" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & _
                             " DocumentTypeHeader varchar(20), DocumentTypeName varchar(100), " & _
                             " DocumentYear int NOT NULL, DocumentMonth int NOT NULL, " & _
                             " DocumentNumber int NOT NULL, TemplateCode varchar(50) NULL, DocumentDate date NULL, " & _
                             " ProductLevelID int NOT NULL, ToInvID int NOT NULL, " & _
                             " MaterialID int NOT NULL, MovementAmount decimal(18,4), MovementInStock int NOT NULL, ApproveDate datetime, UpdateDate datetime); "
                    ' Defines the detail layout; the index covers material, date and sign, which
                    ' are the leading sort keys of the detail reader.
                    dbUtil.sqlExecute(strSql, objCnn)
                    strSql = "ALTER TABLE StockcardView" & reportID & " ADD INDEX StockcardView" & reportID & "Index (MaterialID, DocumentDate, MovementInStock);"
                    dbUtil.sqlExecute(strSql, objCnn)

                    ' Only DetailEachMaterial and DetailEachMaterialAndReceipt fill this table.
                    ' Any other detail type leaves StockcardView empty, so no material gets
                    ' HasMovement.
                    Select Case viewSummaryStockCardType
                        Case ViewStockCardType.DetailEachMaterial
                            ' Takes every document line, including stored documents of types 20
                            ' and 21.
                            strSql = "Insert INTO StockcardView" & reportID & "(DocumentID, ShopID, DocumentTypeID, DocumentTypeHeader, " & _
                                     "DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, DocumentDate, ProductLevelID, " & _
                                     "ToInvID, MaterialID, MovementAmount, MovementInStock, ApproveDate, UpdateDate) " & _
                                     "Select d.DocumentID, d.ShopID, d.DocumentTypeID, d.DocumentTypeHeader, " & _
                                     " d.DocumentTypeName, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.TemplateCode, " & _
                                     " d.DocumentDate, d.ProductLevelID, d.ToInvID, dd.ProductID, " & _
                                     " (MovementInStock * UnitSmallAmount), d.MovementInStock, d.ApproveDate, d.UpdateDate " & _
                                     "From StockcardDocument" & reportID & " d, DocDetail dd, " & _
                                     "StockcardSelectMaterial" & reportID & " sv " & _
                                     "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                                     "dd.ProductID = sv.MaterialID  "
                            dbUtil.sqlExecute(strSql, objCnn)
                        ' Leaves out stored documents of types 20 and 21. In this view, receipt
                        ' and void lines are rebuilt from the sales just below.
                        Case ViewStockCardType.DetailEachMaterialAndReceipt
                            strSql = "Insert INTO StockcardView" & reportID & "(DocumentID, ShopID, DocumentTypeID, DocumentTypeHeader, " & _
                                     "DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, DocumentDate, ProductLevelID, " & _
                                     "ToInvID, MaterialID, MovementAmount, MovementInStock, ApproveDate, UpdateDate) " & _
                                     "Select d.DocumentID, d.ShopID, d.DocumentTypeID, d.DocumentTypeHeader, " & _
                                     " d.DocumentTypeName, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.TemplateCode, " & _
                                     " d.DocumentDate, d.ProductLevelID, d.ToInvID, dd.ProductID, " & _
                                     " (MovementInStock * UnitSmallAmount), d.MovementInStock, d.ApproveDate, d.UpdateDate " & _
                                     "From StockcardDocument" & reportID & " d, DocDetail dd, " & _
                                     "StockcardSelectMaterial" & reportID & " sv " & _
                                     "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                                     "dd.ProductID = sv.MaterialID AND " & _
                                     " d.DocumentTypeID NOT IN (20,21) "
                            dbUtil.sqlExecute(strSql, objCnn)

                            'Insert sale order receipt
                            ListReceiptDetailFromSaleDocument(dbUtil, objCnn, groupOfInvID, dateFrom, dateTo, 0, reportID, GetFrontSystemType(dbUtil, objCnn), True, vDT)
                            ' ListReceiptDetailFromSaleDocument has just filled
                            ' StockCardSaleDetailTemp for all selected materials, since materialID
                            ' 0 is ignored in that mode. Rows are stored with DocumentTypeID 8,
                            ' TransactionID as DocumentID, ComputerID as ShopID, ShopID as
                            ' ProductLevelID and ToInvID 0. UpdateDate, which holds VoidTime on
                            ' void lines, fills both time columns.
                            strSql = "Insert INTO StockcardView" & reportID & "(DocumentID, ShopID, DocumentTypeID, DocumentTypeHeader, " & _
                                     "DocumentTypeName, DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, DocumentDate, ProductLevelID, " & _
                                     "ToInvID, MaterialID, MovementAmount, MovementInStock, ApproveDate, UpdateDate) " & _
                                     "Select TransactionID, ComputerID, 8, DocumentTypeHeader, DocumentTypeName, " & _
                                     " DocumentYear, DocumentMonth, DocumentNumber, '' as TemplateCode, SaleDate, ShopID, 0, MaterialID, " & _
                                     " MovementAmount, MovementInStock, UpdateDate, UpdateDate From StockCardSaleDetailTemp" & reportID
                            dbUtil.sqlExecute(strSql, objCnn)
                            strSql = "Drop Table If Exists StockCardSaleDetailTemp" & reportID & ";"
                            dbUtil.sqlExecute(strSql, objCnn)

                    End Select
            End Select
            'Update Has Movement for Material
            strSql = "Select Distinct MaterialID From StockcardView" & reportID
            ' Flags every material with at least one StockcardView row as HasMovement = 1. The
            ' readers use the flag to hide materials without movement, and to hide deleted
            ' materials unless they moved.
            vDT = dbUtil.List(strSql, objCnn)
            strGrouping = ""
            For intI = 0 To vDT.Rows.Count - 1
                strGrouping = strGrouping & vDT.Rows(intI).Item("MaterialID") & ", "
            Next
            If strGrouping <> "" Then
                strGrouping = Mid(strGrouping, 1, Len(strGrouping) - 2)
                strSql = "Update StockcardSelectMaterial" & reportID & " Set HasMovement = 1 Where MaterialID IN (" & strGrouping & ") "
                dbUtil.sqlExecute(strSql, objCnn)
            End If
            ' The StockcardDocument staging table is no longer needed. StockcardSelectDocument
            ' stays until DropStockcardSummaryTempTable.
            strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Reads FrontSystemType from the first Property row, or returns 1 when there is none. The
    ''' value is passed on as fSystemType, where 0 selects the DocumentType row with ComputerID 0
    ''' and any other value selects the closing computer's row.
    ''' </summary>
    Public Shared Function GetFrontSystemType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim strSql As String
        strSql = "Select FrontSystemType From Property "
        Dim vTable As DataTable
        vTable = dbUtil.List(strSql, objCnn)
        If vTable.Rows.Count = 0 Then
            Return 1
        End If
        Return vTable.Rows(0).Item("FrontSystemType")
    End Function
    ''' <summary>
    ''' Returns the quantity format string from Property. It returns an empty string when there is
    ''' no row, when the value is NULL, or when the query throws.
    ''' </summary>
    Public Shared Function GetMaterialQtyFormat(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As String
        Dim strSql As String
        Dim vDT As DataTable
        strSql = "Select MaterialQtyFormat From Property "
        Try
            vDT = dbUtil.List(strSql, objCnn)
            If vDT.Rows.Count = 0 Then
                Return ""
            Else
                ' A NULL is overwritten with "" in the DataRow first, so the returned value is
                ' always a String.
                If IsDBNull(vDT.Rows(0).Item("MaterialQtyFormat")) = True Then
                    vDT.Rows(0).Item("MaterialQtyFormat") = ""
                End If
                Return vDT.Rows(0).Item("MaterialQtyFormat")
            End If
        Catch e As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Returns one row per selected material and non-deleted unit ratio, in report order with the
    ''' largest UnitSmallRatio first. A material with three large units therefore yields three rows.
    ''' InitAmount is NULL when the material had no opening documents. Needs the tables from
    ''' CreateStockcardSummaryTempTable, run without skipping the calculation.
    ''' </summary>
    Public Shared Function StockcardInitAmount(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String, _
                ByVal bolViewOnlyHasMovement As Boolean) As DataTable

        Dim strHasMovement As String
        ' With the flag set, only materials that moved are returned. Otherwise non-deleted
        ' materials are returned, plus deleted ones that moved.
        If bolViewOnlyHasMovement = True Then
            strHasMovement = " Where ssm.HasMovement = 1 "
        Else
            strHasMovement = " Where ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        Dim strSql As String
        strSql = "Select ssm.*, si.InitAmount, us.UnitSmallID, " & _
                 " us.UnitSmallName, ul.UnitLargeID, ul.UnitLargeName, ur.UnitLargeRatio, ur.UnitSmallRatio From StockcardSelectMaterial" & reportID & " ssm JOIN Materials m ON ssm.MaterialID = m.MaterialID " & _
                 " JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID JOIN UnitRatio ur ON us.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 " & _
                 " JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID " & _
                 " LEFT OUTER JOIN StockcardInitAmount" & reportID & " si ON si.MaterialID = ssm.MaterialID " & _
        strHasMovement & "Order by ssm.MaterialOrdering, ur.UnitSmallRatio DESC "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Lists detail rows per material in report order, then by date, approval time, update time and
    ''' stock sign. At equal times, outgoing rows (-1) come before incoming ones (1). The outer join
    ''' keeps a material without movement as a single row with NULL movement columns. Relies on the
    ''' detail layout of StockcardView.
    ''' </summary>
    Public Shared Function StockcardMovementInOutDetail(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String, _
                ByVal bolViewOnlyHasMovement As Boolean) As DataTable

        Dim strWhere As String
        If bolViewOnlyHasMovement = True Then
            strWhere = " ssm.HasMovement = 1 "
        Else
            strWhere = " ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        Dim strSql As String
        strSql = "Select * From StockcardSelectMaterial" & reportID & " ssm " & _
                 " LEFT OUTER JOIN StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID Where " & _
                 strWhere & "Order by ssm.MaterialOrdering, sv.DocumentDate, sv.ApproveDate, sv.UpdateDate, sv.MovementInStock, sv.DocumentTypeHeader, sv.DocumentNumber "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Builds the column grid for summary reports by pairing each selected material with every
    ''' report column whose Ordering is at least 0. Copied sale groups, whose Ordering becomes -10,
    ''' are left out. In the plain summary the outer join keeps a row with NULL MovementAmount for
    ''' each empty cell.
    ''' </summary>
    Public Shared Function StockcardMovementAmountDetail(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal viewSummaryStockCardType As ViewStockCardType, _
                ByVal reportID As String, _
                ByVal bolViewOnlyHasMovement As Boolean) As DataTable

        Dim strWhere As String
        If bolViewOnlyHasMovement = True Then
            strWhere = " ssm.HasMovement = 1 "
        Else
            strWhere = " ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        Dim strSql As String
        ' The per-date variant uses an inner join, so only cells with movement appear, each with
        ' its date split into parts.
        If viewSummaryStockCardType = ViewStockCardType.SummaryMaterialForEachDate Then
            strSql = "Select ssm.*, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.MovementAmount, sv.DocumentDate, Year(sv.DocumentDate) as DocumentYear, " & _
                     " Month(sv.DocumentDate) as DocumentMonth, Day(sv.DocumentDate) as DocumentDay From StockcardSelectMaterial" & reportID & " ssm JOIN StockcardDocumentTypeGroup" & reportID & " dtg ON " & _
                     " dtg.Ordering >= 0 JOIN StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                     "  sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Where " & strWhere & "Order by ssm.MaterialOrdering, dtg.Ordering "
        Else
            strSql = "Select ssm.*, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.MovementAmount From StockcardSelectMaterial" & reportID & " ssm JOIN StockcardDocumentTypeGroup" & reportID & " dtg ON " & _
                     " dtg.Ordering >= 0 " & _
                     " LEFT OUTER JOIN StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                     "  sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Where " & strWhere & "Order by ssm.MaterialOrdering, dtg.Ordering "
        End If
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Builds the same grid for the sale columns, taken from the base DocumentTypeGroup rows with
    ''' Ordering -1. The plain variant returns a NULL amount where a material had no movement in a
    ''' sale group.
    ''' </summary>
    Public Shared Function StockcardSaleAmountDetail(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal viewSummaryStockCardType As ViewStockCardType, _
                ByVal reportID As String, _
                ByVal bolViewOnlyHasMovement As Boolean) As DataTable
        Dim strWhere As String
        If bolViewOnlyHasMovement = True Then
            strWhere = " ssm.HasMovement = 1 "
        Else
            strWhere = " ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        Dim strSql As String
        If viewSummaryStockCardType = ViewStockCardType.SummaryMaterialForEachDate Then
            strSql = "Select ssm.*, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.MovementAmount, sv.DocumentDate, Year(sv.DocumentDate) as DocumentYear, " & _
                     " Month(sv.DocumentDate) as DocumentMonth, Day(sv.DocumentDate) as DocumentDay From StockcardSelectMaterial" & reportID & " ssm JOIN DocumentTypeGroup dtg ON " & _
                     " dtg.Ordering = -1 JOIN StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                     "     sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Where " & strWhere & "Order by ssm.MaterialOrdering, dtg.Ordering "
        Else
            strSql = "Select ssm.*, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.MovementAmount From StockcardSelectMaterial" & reportID & " ssm JOIN DocumentTypeGroup dtg ON " & _
                     " dtg.Ordering = -1 " & _
                     " LEFT OUTER JOIN StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                     "     sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Where " & strWhere & "Order by ssm.MaterialOrdering, dtg.Ordering "
        End If
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Drops every per-report table by name; Drop If Exists does not fail when a table is absent.
    ''' No Return is reached, so the function yields the Integer default, 0.
    ''' </summary>
    Public Shared Function DropStockcardSummaryTempTable(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String) As Integer
        Dim strSql As String
        'Drop Temp Table
        strSql = "Drop Table If Exists StockcardSelectMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockcardInitAmount" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockcardView" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockcardHasMovement" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockcardSelectDocument" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists StockSelectMaterialUnit" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists StockcardDocumentTypeGroup" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the opening balance of one material before initBeforeThisDate. On the first of a
    ''' month it is the unsigned sum of approved type 10 document lines dated that day. On any other
    ''' day it is the signed sum of approved documents from the first of the month up to the day
    ''' before. For the 15th, the window runs from the 1st to the 14th.
    ''' </summary>
    Public Shared Function InitStockForEachProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                   ByVal groupOfInvID As String, _
                   ByVal initBeforeThisDate As Date, _
                   ByVal materialID As Integer, _
                   ByVal langID As Integer) As DataTable
        Dim strSql, strStartDate, strEndDate As String
        If initBeforeThisDate.Day = 1 Then
            strStartDate = FormatDateForMySQL(initBeforeThisDate)
            strSql = "Select dd.ProductID, Sum(UnitSmallAmount) as InitAmount From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                     " d.DocumentTypeID = 10 AND d.DocumentDate = " & strStartDate & " AND " & _
                     " d.ProductLevelID IN (" & groupOfInvID & ") AND dd.ProductID = " & materialID & " AND " & _
                     " d.DocumentStatus = 2 Group By dd.ProductID "
        Else
            strStartDate = FormatDateForMySQL(initBeforeThisDate.AddDays(1 - initBeforeThisDate.Day))
            strEndDate = FormatDateForMySQL(initBeforeThisDate)
            strSql = "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) as InitAmount From Document d, DocDetail dd, " & _
                     "DocumentType dt Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                     " d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND " & _
                     " dt.LangID = " & langID & " AND dt.ComputerID = 0 AND d.DocumentDate >= " & strStartDate & " AND " & _
                     " d.DocumentDate < " & strEndDate & " AND d.ProductLevelID IN (" & groupOfInvID & ") AND " & _
                     " dd.ProductID = " & materialID & " AND d.DocumentStatus = 2 Group by dd.ProductID "
        End If
        Return dbUtil.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Returns the document lines of one material from dateFrom through the end of dateTo, in date,
    ''' approval-time and type order. Transfer-stock documents and types that do not move stock are
    ''' left out, and a missing document-type group reads as -99. A single inventory ID is answered
    ''' with one direct query. A comma list is staged through StockcardDocument and
    ''' StockcardSelectDocument, and that path also returns FromInvID.
    ''' </summary>
    Public Shared Function StockcardForEachMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal groupOfInvID As String, _
                ByVal dateFrom As Date, _
                ByVal dateTo As Date, _
                ByVal materialID As Integer, _
                ByVal langID As Integer, _
                ByVal reportID As String) As DataTable
        Dim strGroupOfInv As String
        Dim strSql, strStartDate, strEndDate As String
        strStartDate = FormatDateForMySQL(dateFrom)
        strEndDate = FormatDateForMySQL(dateTo.AddDays(1))
        If InStr(groupOfInvID, ",", CompareMethod.Binary) = 0 Then
            strSql = "Select dd.ProductID, (MovementInStock * UnitSmallAmount) as StockAmount, m.MaterialCode, " & _
                     " m.MaterialName, us.UnitSmallID, us.UnitSmallName, d.DocumentDate, dt.DocumentTypeHeader, " & _
                     " d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dp.TemplateCode, " & _
                     " IF (dtg.DocumentTypeGroupID IS NULL, -99, dtg.DocumentTypeGroupID) as DocumentTypeGroupID, " & _
                     " dt.DocumentTypeName, d.DocumentID, d.ShopID, IF (d.ApproveDate IS NULL, d.UpdateDate, d.ApproveDate) as ApproveDate From Document d INNER JOIN DocDetail dd ON d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & _
                     " INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND" & _
                     " dt.LangID = " & langID & " AND dt.ComputerID = 0 " & _
                     " INNER JOIN Materials m ON dd.ProductID = m.MaterialID " & _
                     " INNER JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID " & _
                     " LEFT OUTER JOIN DocumentTypeGroupValue dtg ON dtg.DocumentTypeID = d.DocumentTypeID " & _
                     " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND" & _
                     " d.FromTemplateShopID = dp.TemplateShopID" & _
                     " Where d.DocumentTypeID NOT IN (" & DOCUMENTTYPE_TRANSFERSTOCK & ") AND   d.DocumentDate >= " & strStartDate & " AND" & _
                     " d.DocumentDate < " & strEndDate & " AND  d.ProductLevelID = " & groupOfInvID & " AND  m.MaterialID = " & materialID & _
                     " AND d.DocumentStatus = 2 AND dt.MovementInStock <> 0 Order by DocumentDate, ApproveDate, d.DocumentTypeID "
            Return dbUtil.List(strSql, objCnn)
        Else

            ' The staging tables have the same names as CreateStockcardSummaryTempTable's tables.
            ' Using the reportID of an open summary report here therefore replaces its
            ' StockcardSelectDocument table.
            strGroupOfInv = "AND d.ProductLevelID IN (" & groupOfInvID & ") "
            strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "Create Table If Not Exists StockcardDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & _
                     " FromInvID int NOT NULL, DocumentYear int NOT NULL, DocumentMonth int NOT NULL, " & _
                     " DocumentNumber int NOT NULL, TemplateCode varchar(50) NULL, DocumentDate date NULL, ApproveDate datetime NULL, UpdateDate datetime NULL); "
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "ALTER TABLE StockcardDocument" & reportID & " ADD INDEX StockcardDocument" & reportID & "Index (ShopID, DocumentTypeID);"
            dbUtil.sqlExecute(strSql, objCnn)

            ' First stage: approved, non-transfer documents of the listed inventories in the
            ' window, with template codes attached by an outer join.
            strSql = "Insert INTO StockcardDocument" & reportID & "(DocumentID, ShopID, DocumentTypeID, FromInvID, " & _
                     " DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, DocumentDate, ApproveDate, UpdateDate) " & _
                     "Select d.DocumentID, d.ShopID, d.DocumentTypeID, d.FromInvID, d.DocumentYear, " & _
                     " d.DocumentMonth, d.DocumentNumber, dp.TemplateCode, d.DocumentDate, d.ApproveDate, d.UpdateDate From Document d" & _
                     " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND" & _
                     " d.FromTemplateShopID = dp.TemplateShopID " & _
                     "Where d.DocumentTypeID NOT IN (" & DOCUMENTTYPE_TRANSFERSTOCK & ") AND d.DocumentDate >= " & strStartDate & " AND " & _
                     " d.DocumentDate < " & strEndDate & strGroupOfInv & _
                     " AND d.DocumentStatus = 2 "
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists StockcardSelectDocument" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "Create Table If Not Exists StockcardSelectDocument" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeGroupID int NOT NULL, " & _
                     " DocumentTypeID int NOT NULL, FromInvID int NOT NULL, MovementInStock int NOT NULL, " & _
                     " DocumentTypeHeader varchar(50) NULL, DocumentTypeName varchar(200) NULL, " & _
                     " DocumentYear int NOT NULL, DocumentMonth int NOT NULL, DocumentNumber int NOT NULL, " & _
                     " TemplateCode varchar(50) NULL, DocumentDate date NULL, ApproveDate datetime NULL, UpdateDate datetime NULL); "
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "ALTER TABLE StockcardSelectDocument" & reportID & " ADD INDEX StockcardSelectDocument" & reportID & "Index (DocumentID, ShopID);"
            dbUtil.sqlExecute(strSql, objCnn)

            ' Second stage: attaches the document type's sign, header, name and group (-99 when it
            ' has none) and drops types with MovementInStock 0. A type listed in two groups
            ' produces two rows per document.
            strSql = "Insert INTO StockcardSelectDocument" & reportID & "(DocumentID, ShopID, DocumentTypeGroupID, " & _
                     " DocumentTypeID, FromInvID, MovementInStock, DocumentTypeHeader, DocumentTypeName, " & _
                     " DocumentYear, DocumentMonth, DocumentNumber, TemplateCode, DocumentDate, ApproveDate, UpdateDate) " & _
                     "Select d.DocumentID, d.ShopID, IF (dtg.DocumentTypeGroupID IS NULL, -99, dtg.DocumentTypeGroupID) as DocumentTypeGroupID, " & _
                     " d.DocumentTypeID, d.FromInvID, " & _
                     " dt.MovementInStock, dt.DocumentTypeHeader, dt.DocumentTypeName, " & _
                     " d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.TemplateCode, d.DocumentDate, d.ApproveDate, d.UpdateDate From StockcardDocument" & reportID & " d " & _
                     "INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                     " d.ShopID = dt.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0" & _
                     " LEFT OUTER JOIN DocumentTypeGroupValue dtg ON dtg.DocumentTypeID = dt.DocumentTypeID " & _
                     "Where dt.MovementInStock <> 0 "
            dbUtil.sqlExecute(strSql, objCnn)

            ' Builds the final rows for the one material, with StockAmount already signed and in
            ' small units.
            strSql = "Select dd.ProductID, (MovementInStock * UnitSmallAmount) as StockAmount, m.MaterialCode, " & _
                     " m.MaterialName, us.UnitSmallID, us.UnitSmallName, d.DocumentDate, d.DocumentTypeHeader, " & _
                     " d.DocumentTypeName, d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.TemplateCode, " & _
                     " d.DocumentTypeGroupID, d.FromInvID, d.DocumentID, d.ShopID, IF (d.ApproveDate IS NULL, d.UpdateDate, d.ApproveDate) as ApproveDate From StockcardSelectDocument" & reportID & " d, DocDetail dd, Materials m, UnitSmall us " & _
                     "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND" & _
                     " dd.ProductID = m.MaterialID AND  m.MaterialID = " & materialID & " AND m.UnitSmallID = us.UnitSmallID " & _
                     "Order by DocumentDate, ApproveDate, d.DocumentTypeID "

            Dim vDT As DataTable
            vDT = dbUtil.List(strSql, objCnn)

            ' Drops both staging tables once the result is in memory.
            strSql = "Drop Table If Exists StockcardDocument" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            strSql = "Drop Table If Exists StockcardSelectDocument" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
            Return vDT

        End If
    End Function
    ''' <summary>
    ''' Reads rows in MaterialID order, with the default configured unit first and then smaller
    ''' ratios. The first row of each material, which RetrieveMaterialUnitForDisplayStock keeps, is
    ''' the unit used for display.
    ''' </summary>
    Public Shared Function StockcardMaterialUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportID As String) As DataTable
        Dim vDT As DataTable
        Dim strSql As String
        strSql = "Select *  From StockSelectMaterialUnit" & reportID & " Order by MaterialID, IsDefault DESC, UnitSmallRatio "
        vDT = dbUtil.List(strSql, objCnn)
        Return RetrieveMaterialUnitForDisplayStock(vDT)
    End Function
    ''' <summary>
    ''' Makes the same choice for one material. It uses the monthly-stock unit setting of group 1
    ''' when present, default first, and otherwise every non-deleted ratio of the material's small
    ''' unit. Either way, only the first row survives.
    ''' </summary>
    Public Shared Function GetMaterialUnitForStockCard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer) As DataTable
        Dim vDT As DataTable
        Dim strSql As String
        Dim intSettingGroupID As Integer = 1
        strSql = "Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
        " ur.UnitSmallID, ur.UnitLargeID, md.IsDefault From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur Where md.MaterialID = " & materialID & " AND" & _
                    " md.SettingGroupID = " & intSettingGroupID & " AND " & _
                    " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND ul.UnitLargeID = md.SelectUnitLargeID AND " & _
                    " us.UnitSmallID = md.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND " & _
                    " ur.UnitLargeID = ul.UnitLargeID Order By md.MaterialID, md.IsDefault DESC, ur.UnitSmallRatio "
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            'Retrieve No unit for daily stock because this available from back office material unit setting
            strSql = "Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
            " ur.UnitSmallID, ur.UnitLargeID, 0 From Materials m, UnitSmall us, UnitLarge ul, UnitRatio ur Where m.MaterialID = " & materialID & " AND m.UnitSmallID = us.UnitSmallID AND " & _
                         " ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID "
            vDT = dbUtil.List(strSql, objCnn)
        End If
        Return RetrieveMaterialUnitForDisplayStock(vDT)
    End Function
    ''' <summary>
    ''' Rows must arrive grouped by MaterialID, because only adjacent duplicates are caught: IDs 5,
    ''' 5, 7 leave 5, 7.
    ''' </summary>
    Private Shared Function RetrieveMaterialUnitForDisplayStock(ByVal dtMaterialUnit As DataTable) As DataTable
        'Keep only the first unit row of each material.
        Dim intI As Integer
        Dim intLastMaterialID As Integer
        ' The For upper bound is fixed when the loop starts. After each RemoveAt, the index steps
        ' back to reread the shifted row, and the guard ends the loop once it passes the shrunken
        ' row count.
        For intI = 0 To dtMaterialUnit.Rows.Count - 1
            If intI >= dtMaterialUnit.Rows.Count Then
                Exit For
            End If
            If intLastMaterialID = dtMaterialUnit.Rows(intI).Item("MaterialID") Then
                dtMaterialUnit.Rows.RemoveAt(intI)
                intI = intI - 1
            Else
                intLastMaterialID = dtMaterialUnit.Rows(intI).Item("MaterialID")
            End If
        Next
        Return dtMaterialUnit
    End Function

    ''' <summary>
    ''' Returns True only when every listed inventory found in ProductLevel has a nonzero
    ''' ListMaterialSetByMonthlyStock. Sorting descending puts the smallest flag in the last row,
    ''' and that row decides. Flags 1 and 0 give False. No rows also give False, and IDs missing
    ''' from ProductLevel are ignored.
    ''' </summary>
    Public Shared Function IsListMaterialFromMonthlyStockMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvID As String) As Boolean
        Dim strSql As String
        Dim vDT As DataTable
        'Check ListMaterialFromMonthlyStockMaterial Setting
        strSql = "Select ProductLevelID, ListMaterialSetByMonthlyStock From ProductLevel Where ProductLevelID IN (" & groupOfInvID & ") " & _
                  "Order by ListMaterialSetByMonthlyStock DESC "
        vDT = dbUtil.List(strSql, objCnn)

        If vDT.Rows.Count = 0 Then
            Return False
        ElseIf vDT.Rows(vDT.Rows.Count - 1).Item("ListMaterialSetByMonthlyStock") = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Returns the group of the first DocumentTypeGroupValue row for the two transfer types used by
    ''' the DORO form, or 0 when neither type is grouped.
    ''' </summary>
    Public Shared Function GetTransferDocumentTypeGroupIDForDoroForm(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim vDT As DataTable
        Dim strSql As String
        strSql = "Select DocumentTypeGroupID From DocumentTypeGroupValue Where DocumentTypeID IN (" & DOCUMENTTYPE_ROTRANSFERBAKERY_TELRALIX & ", " & DOCUMENTTYPE_ROTRANSFER & ")"
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            Return 0
        End If
        Return vDT.Rows(0).Item("DocumentTypeGroupID")
    End Function
    ''' <summary>
    ''' Sale groups carry Ordering -1, so isIncludeSaleColumn widens the filter to include them.
    ''' Rows sort by Ordering, then by ID.
    ''' </summary>
    Public Shared Function ListDocumentTypeGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isIncludeSaleColumn As Boolean) As DataTable
        Dim strSql, strWhere As String
        If isIncludeSaleColumn = True Then
            strWhere = " Where Ordering >= -1 "
        Else
            strWhere = " Where Ordering >= 0 "
        End If
        strSql = "Select * From DocumentTypeGroup " & strWhere & "Order by Ordering, DocumentTypeGroupID "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns True when some stock-moving document type has no group and at least one approved
    ''' document uses it. Only types of shop 1 and language 1 that are not deleted count, and
    ''' DOCUMENTTYPE_TRANSFERSTOCK, DOCUMENTTYPE_PREPAREDOCUMENT and DOCUMENTTYPE_ROANDCREATEPO are
    ''' left out. Documents of such types fall into the -99 column of the reports.
    ''' </summary>
    Public Shared Function HasDocumentTypeNotInDocumentTypeGroupValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim strSql, strWhere As String
        Dim vDT As DataTable
        Dim intI As Integer
        strWhere = DOCUMENTTYPE_TRANSFERSTOCK & ", " & DOCUMENTTYPE_PREPAREDOCUMENT & ", " & DOCUMENTTYPE_ROANDCREATEPO
        strSql = "Select Distinct dt.DocumentTypeID From DocumentType dt LEFT OUTER JOIN DocumentTypeGroupValue dv ON dt.DocumentTypeID = dv.DocumentTypeID " & _
                 "Where dt.ShopID = 1 AND dt.LangID = 1 AND dt.Deleted = 0 AND dt.DocumentTypeID NOT IN (" & strWhere & ") AND " & _
                 " dt.MovementInStock <> 0 AND dv.DocumentTypeID IS NULL " & _
                 "Order by dt.DocumentTypeID "
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            Return False
        End If
        strWhere = ""
        For intI = 0 To vDT.Rows.Count - 1
            strWhere = strWhere & vDT.Rows(intI).Item("DocumentTypeID") & ", "
        Next
        strWhere = Mid(strWhere, 1, Len(strWhere) - 2)

        ' Counts the approved documents of the ungrouped types. Count always yields a row, so the
        ' zero test decides the result.
        strSql = "Select Count(*) as NoDoc From Document Where DocumentTypeID IN (" & strWhere & ") AND DocumentStatus = 2 "
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            Return False
        End If
        If vDT.Rows(0).Item("NoDoc") = 0 Then
            Return False
        End If
        Return True
    End Function
    Public Shared Function ListSaleDocumentTypeGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSql As String
        strSql = "Select * From DocumentTypeGroup Where Ordering = -1 "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Lists the materials of one inventory whose stock at viewAtDate is below (or at) the minimum,
    ''' or below (or at) zero, depending on lessThanAmountType. It returns the unit rows for those
    ''' materials through dtMaterialUnit. Working tables are suffixed with staffID and dropped
    ''' before returning.
    ''' </summary>
    Public Shared Function ListMinimumStockMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal isListMaterialFromMonthlyStock As Boolean, _
                ByVal invID As Integer, _
                ByVal langID As Integer, _
                ByVal staffID As Integer, _
                ByVal orderingType As Integer, _
                ByVal orderGroup As Integer, _
                ByVal orderDept As Integer, _
                ByVal orderMat As Integer, _
                ByVal viewAtDate As Date, _
                ByVal EnableDocGroupSetting As Boolean, _
                ByVal lessThanAmountType As StockCardModule.ReturnLessThanMinimumStockType, _
                ByRef dtMaterialUnit As DataTable) As DataTable
        Dim strSql, strOrderingGroup As String
        Dim vDT, vDTStockCount As DataTable
        Dim dtmMaxTransfer As Date
        Dim intI, intSettingGroupID, intMinimumStockGroupID As Integer
        Dim strStockBeforeThisDate, strStockMaterial, strHaving, strDaily As String

        strOrderingGroup = ""
        strStockBeforeThisDate = FormatDateForMySQL(viewAtDate)

        ' Only the existence of an approved transfer-stock document on or before viewAtDate
        ' matters below; its date is not used otherwise.
        strSql = "Select Max(DocumentDate) as MaxTransferDate From Document Where DocumentTypeID = " & DOCUMENTTYPE_TRANSFERSTOCK & " AND ProductLevelID = " & invID & " AND" & _
                 " DocumentDate <= " & strStockBeforeThisDate & " AND DocumentStatus = 2 "
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            dtmMaxTransfer = Date.MinValue
        Else
            If IsDBNull(vDT.Rows(0).Item("MaxTransferDate")) = True Then
                dtmMaxTransfer = Date.MinValue
            Else
                dtmMaxTransfer = vDT.Rows(0).Item("MaxTransferDate")
            End If
        End If

        ' Without such a document, the balance window starts at Date.MinValue. With one, it starts
        ' on the first of viewAtDate's month, so for viewAtDate on the 20th it starts on the 1st.
        If dtmMaxTransfer = Date.MinValue Then
            strDaily = FormatDateForMySQL(dtmMaxTransfer)
        Else
            strDaily = FormatDateForMySQL(viewAtDate.AddDays(1 - viewAtDate.Day))
        End If
        ' Builds the sort clause from the ordering options; unknown option values add nothing.
        ' sv.CurrentAmount always closes the clause, so it never ends in a comma. orderingType 0
        ' with options 1, 2, 2 gives "Order By mg.MaterialGroupCode, md.MaterialDeptName,
        ' m.MaterialName, m.MaterialID, sv.CurrentAmount".
        strOrderingGroup = "Order By "
        Select Case orderingType
            Case 0
                'By group, department and material
                Select Case orderGroup
                    Case 0
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupCode, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupName, "
                End Select
                Select Case orderDept
                    Case 0
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptCode, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptName, "
                End Select
                Select Case orderMat
                    Case 0
                        strOrderingGroup = strOrderingGroup & " m.MaterialID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " m.MaterialName, m.MaterialID, "
                End Select
            Case 1
                'By material name
                Select Case orderMat
                    Case 0
                        strOrderingGroup = strOrderingGroup & " m.MaterialID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " m.MaterialName, m.MaterialID, "
                End Select
        End Select
        strOrderingGroup = strOrderingGroup & " sv.CurrentAmount "

        ' Holds the current stock per material for this user's run; the table is dropped at the
        ' end.
        strSql = "Drop Table If Exists StockcardForMinimum" & staffID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists StockcardForMinimum" & staffID & " (MaterialID int NOT NULL, CurrentAmount decimal(18,4)); "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "ALTER TABLE StockcardForMinimum" & staffID & " ADD INDEX  StockcardForMinimum" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSql, objCnn)

        ' Takes the signed sum of approved documents from the window start through viewAtDate,
        ' inclusive. Type 10 documents count only when dated exactly on the window start, so a
        ' later type 10 document inside the window is ignored. The monthly-stock variant keeps
        ' only materials on invID's monthly stock list.
        If isListMaterialFromMonthlyStock = False Then
            strSql = "Insert INTO StockcardForMinimum" & staffID & " Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) From Document d, DocDetail dd, " & _
                 "DocumentType dt Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                 " d.ProductLevelID = " & invID & " AND d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND " & _
                 " dt.LangID = " & langID & " AND dt.ComputerID = 0 AND " & _
                 " ((d.DocumentDate >= " & strDaily & " AND d.DocumentDate <= " & strStockBeforeThisDate & " AND d.DocumentTypeID <> 10) OR " & _
                 " (d.DocumentDate = " & strDaily & " AND d.DocumentTypeID = 10)) AND " & _
                 " d.DocumentStatus = 2 Group by dd.ProductID "
        Else
            strSql = " Insert INTO StockcardForMinimum" & staffID & "  Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount)  From Document d, DocDetail dd, " & _
                 "DocumentType dt, MonthlyStockMaterial msm  Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  " & _
                 " d.ProductLevelID = " & invID & " AND d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND  " & _
                 " dt.LangID = " & langID & " AND dt.ComputerID = 0 AND " & _
                 " ((d.DocumentDate >= " & strDaily & " AND d.DocumentDate <= " & strStockBeforeThisDate & " AND d.DocumentTypeID <> 10) OR " & _
                 " (d.DocumentDate = " & strDaily & " AND d.DocumentTypeID = 10)) AND  " & _
                 " d.DocumentStatus = 2 AND dd.ProductID = msm.MaterialID AND msm.ProductLevelID = " & invID & " Group by dd.ProductID "
        End If

        dbUtil.sqlExecute(strSql, objCnn)

        ' Materials with no documents get a balance of 0, so a positive minimum still flags them.
        If isListMaterialFromMonthlyStock = False Then
            strSql = "Insert INTO StockcardForMinimum" & staffID & " Select m.MaterialID, 0 From Materials m LEFT OUTER JOIN StockcardForMinimum" & staffID & " s ON " & _
                "m.MaterialID = s.MaterialID Where s.MaterialID IS NULL AND m.Deleted = 0 "
        Else
            strSql = "Insert INTO StockcardForMinimum" & staffID & " Select m.MaterialID, 0 From MonthlyStockMaterial msm INNER JOIN " & _
                     "Materials m ON msm.MaterialID = m.MaterialID AND msm.ProductLevelID = " & invID & _
                     " LEFT OUTER JOIN StockcardForMinimum" & staffID & " s ON " & _
                     "m.MaterialID = s.MaterialID Where s.MaterialID IS NULL AND m.Deleted = 0 "
        End If

        'Following for material unit table store all material unit include name and ratio.
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists MinimumSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists MinimumSelectMaterialUnit" & staffID & " (MaterialID int NOT NULL, UnitSmallName varchar(50), UnitLargeName varchar(50), " & _
                 " UnitSmallRatio int, UnitLargeRatio int, IsDefault tinyint default '0'); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' The unit setting group is the shop's own when document-group settings are enabled (0
        ' when the shop has none), otherwise group 1.
        If EnableDocGroupSetting = True Then
            intSettingGroupID = GetMaterialUnitSettingGroup(dbUtil, objCnn, invID)
        Else
            intSettingGroupID = 1
        End If

        ' Materials with a unit setting for document type 7 in that group get their configured
        ' units; the rest fall back to all ratios of their small unit.
        strSql = "Select Distinct m.MaterialID From StockcardForMinimum" & staffID & " m, MaterialDocumentTypeUnitSetting md Where m.MaterialID = md.MaterialID AND md.SettingGroupID = " & intSettingGroupID & " AND " & _
                 " md.DocumentTypeID = " & 7
        vDT = dbUtil.List(strSql, objCnn)
        strStockMaterial = ""
        For intI = 0 To vDT.Rows.Count - 1
            strStockMaterial = strStockMaterial & vDT.Rows(intI).Item("MaterialID") & ", "
        Next

        If strStockMaterial <> "" Then
            strStockMaterial = Mid(strStockMaterial, 1, Len(strStockMaterial) - 2)

            strSql = "Insert INTO MinimumSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                     " UnitSmallRatio, UnitLargeRatio, IsDefault)  Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                     " md.IsDefault From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur Where md.MaterialID IN (" & _
                      strStockMaterial & ") AND md.SettingGroupID = " & intSettingGroupID & " AND " & _
                     " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND ul.UnitLargeID = md.SelectUnitLargeID AND " & _
                     " us.UnitSmallID = md.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND " & _
                     " ur.UnitLargeID = ul.UnitLargeID "
            dbUtil.sqlExecute(strSql, objCnn)
        Else
            strStockMaterial = "-1"
        End If

        strSql = "Insert INTO MinimumSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                 " UnitSmallRatio, UnitLargeRatio, IsDefault)  Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                 "0 From StockcardForMinimum" & staffID & " sf, Materials m, UnitSmall us, UnitLarge ul, UnitRatio ur Where sf.MaterialID NOT IN (" & _
                  strStockMaterial & ") AND sf.MaterialID = m.MaterialID AND " & _
                 " m.UnitSmallID = us.UnitSmallID AND " & _
                 " ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID "
        dbUtil.sqlExecute(strSql, objCnn)

        ' dtMaterialUnit keeps every unit row, sorted by material, default first, then by ratio.
        ' Unlike StockcardMaterialUnit, it is not reduced to one row per material.
        strSql = " Select *  From MinimumSelectMaterialUnit" & staffID & " Order by MaterialID, IsDefault DESC, UnitSmallRatio "
        dtMaterialUnit = dbUtil.List(strSql, objCnn)

        ' When the minimum-stock group table exists, a per-inventory group overrides
        ' Materials.MinimumStock. The lowest linked non-deleted group ID is used, and -1 means
        ' there is none.
        If POSDBSQLFront.POSUtilSQL.IsTableExist(dbUtil, objCnn, "MaterialMinimumStockGroup") = True Then
            strSql = "Select mgi.MinimumStockGroupID From MaterialMinimumStockGroup mg, MaterialMinimumStockGroupLinkInventory mgi Where mg.MinimumStockGroupID = mgi.MinimumStockGroupID AND mgi.InventoryID = " & invID & " AND mg.Deleted = 0 Order By mgi.MinimumStockGroupID "
            vDT = dbUtil.List(strSql, objCnn)
            If vDT.Rows.Count = 0 Then
                intMinimumStockGroupID = -1
            Else
                intMinimumStockGroupID = vDT.Rows(0).Item("MinimumStockGroupID")
            End If
        Else
            intMinimumStockGroupID = -1
        End If

        ' Compares against Materials.MinimumStock. strHaving is really a WHERE fragment, and the
        ' two zero types ignore the minimum.
        If intMinimumStockGroupID = -1 Then
            Select Case lessThanAmountType
                Case StockCardModule.ReturnLessThanMinimumStockType.LessThanMinimumStockAmount
                    strHaving = " AND m.MinimumStock > sv.CurrentAmount "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessOrEqualMinimumStockAmount
                    strHaving = " AND m.MinimumStock >= sv.CurrentAmount "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessThanZeroAmount
                    strHaving = " AND sv.CurrentAmount < 0 "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessOrEqualZeroAmount
                    strHaving = " AND sv.CurrentAmount <= 0 "
                Case Else
                    strHaving = " AND m.MinimumStock > sv.CurrentAmount "
            End Select

            strSql = "Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " & _
                          " md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                          " m.MaterialID, m.MaterialCode, m.MaterialName, sv.CurrentAmount, m.MinimumStock From MaterialGroup mg, MaterialDept md, Materials m, " & _
                          "StockcardForMinimum" & staffID & " sv" & _
                          " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                          " m.MaterialID = sv.MaterialID AND m.Deleted = 0 " & strHaving & strOrderingGroup
        Else

            ' Group minimums are stored in a larger unit and converted with UnitSmallRatio. A
            ' minimum of 2 at ratio 12 is 24, so a balance of 20 is listed. A material with no row
            ' in the group has a minimum of 0.
            Select Case lessThanAmountType
                Case StockCardModule.ReturnLessThanMinimumStockType.LessThanMinimumStockAmount
                    strHaving = " AND IF (ms.MinimumStock IS NULL, 0, (ms.MinimumStock * ms.UnitSmallRatio)) > sv.CurrentAmount "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessOrEqualMinimumStockAmount
                    strHaving = " AND IF (ms.MinimumStock IS NULL, 0, (ms.MinimumStock * ms.UnitSmallRatio)) >= sv.CurrentAmount "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessThanZeroAmount
                    strHaving = " AND sv.CurrentAmount < 0 "
                Case StockCardModule.ReturnLessThanMinimumStockType.LessOrEqualZeroAmount
                    strHaving = " AND sv.CurrentAmount <= 0 "
                Case Else
                    strHaving = " AND IF (ms.MinimumStock IS NULL, 0, (ms.MinimumStock * ms.UnitSmallRatio)) > sv.CurrentAmount "
            End Select

            strSql = "Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " & _
                     " md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                     " m.MaterialID, m.MaterialCode, m.MaterialName, sv.CurrentAmount, IF (ms.MinimumStock IS NULL, 0, (ms.MinimumStock * ms.UnitSmallRatio)) as MinimumStock From MaterialGroup mg INNER JOIN MaterialDept md ON mg.MaterialGroupID = md.MaterialGroupID " & _
                     " INNER JOIN Materials m ON md.MaterialDeptID = m.MaterialDeptID " & _
                     " INNER JOIN StockcardForMinimum" & staffID & " sv ON " & _
                     " m.MaterialID = sv.MaterialID " & _
                     " LEFT OUTER JOIN MaterialMinimumStockTable ms ON ms.MaterialID = m.MaterialID AND ms.MinimumStockGroupID = " & intMinimumStockGroupID & _
                     " Where m.Deleted = 0 " & strHaving & strOrderingGroup
        End If
        vDTStockCount = dbUtil.List(strSql, objCnn)

        ' The result is already in memory, so both working tables can be dropped.
        strSql = "Drop Table If Exists StockcardForMinimum" & staffID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists MinimumSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        Return vDTStockCount
    End Function
    ''' <summary>
    ''' Returns SettingGroupID from the first row configured for any of the listed inventories, or 0
    ''' when none has a row.
    ''' </summary>
    Public Shared Function GetMaterialUnitSettingGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvID As String) As Integer
        Dim strSql As String
        Dim vDT As DataTable

        'Get Document type setting group for this shop from back office material doctype unit setting option
        strSql = " Select *  From MaterialDocumentTypeUnitSettingShop  Where ProductLevelID IN (" & groupOfInvID & " )"
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            'Use default doc type group
            Return 0
        Else
            Return vDT.Rows(0).Item("SettingGroupID")
        End If

    End Function
    ''' <summary>
    ''' Lists non-deleted materials whose units cannot be shown, tagged by MissingType. Type 1 means
    ''' the small unit has no active ratio. Type 2 means every active ratio of the small unit points
    ''' to a missing large unit. Type 3 means the small unit itself is missing. Sorted as in
    ''' ListMinimumStockMaterial, ending with MissingType.
    ''' </summary>
    Public Shared Function ListMaterialMissingUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer, _
              ByVal reportID As String, _
              ByVal orderingType As Integer, _
              ByVal orderGroup As Integer, _
              ByVal orderDept As Integer, _
              ByVal orderMat As Integer) As DataTable

        Dim strSql, strOrderingGroup As String
        Dim vDT As DataTable

        strOrderingGroup = ""
        strOrderingGroup = "Order By "
        Select Case orderingType
            Case 0
                'By group, department and material
                Select Case orderGroup
                    Case 0
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupCode, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " mg.MaterialGroupName, "
                End Select
                Select Case orderDept
                    Case 0
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptCode, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " md.MaterialDeptName, "
                End Select
                Select Case orderMat
                    Case 0
                        strOrderingGroup = strOrderingGroup & " m.MaterialID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " m.MaterialName, m.MaterialID, "
                End Select
            Case 1
                'By material name
                Select Case orderMat
                    Case 0
                        strOrderingGroup = strOrderingGroup & " m.MaterialID, "
                    Case 1
                        strOrderingGroup = strOrderingGroup & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderingGroup = strOrderingGroup & " m.MaterialName, m.MaterialID, "
                End Select
        End Select
        strOrderingGroup = strOrderingGroup & " mu.MissingType "

        strSql = "Drop Table If Exists MaterialMissingUnitTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists MaterialMissingUnitTemp" & reportID & " (MaterialID int NOT NULL, MissingType int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists MissingUnitTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists MissingUnitTemp" & reportID & " (UnitSmallID int NOT NULL, MissingType int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists UnitRatioNumber" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists UnitRatioNumber" & reportID & " (UnitSmallID int NOT NULL, NumberRatio int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists UnitLargeMissing" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists UnitLargeMissing" & reportID & " (UnitSmallID int NOT NULL, NumberMissing int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Counts, per small unit, the active ratios whose large unit row is missing.
        strSql = "Insert INTO UnitLargeMissing" & reportID & " Select ur.UnitSmallID, Count(*) From UnitRatio ur LEFT OUTER JOIN UnitLarge ul ON" & _
                 " ur.UnitLargeID = ul.UnitLargeID Where ur.Deleted = 0 AND ul.UnitLargeName IS NULL Group by ur.UnitSmallID "
        dbUtil.sqlExecute(strSql, objCnn)
        ' Counts the total active ratios for each small unit in that list.
        strSql = "Insert INTO UnitRatioNumber" & reportID & " Select ur.UnitSmallID, Count(*) From UnitRatio ur, UnitLargeMissing" & reportID & _
                 " um Where ur.Deleted = 0 AND ur.UnitSmallID = um.UnitSmallID Group by ur.UnitSmallID "
        dbUtil.sqlExecute(strSql, objCnn)

        ' A small unit is type 2 only when the two counts match; otherwise at least one usable
        ' ratio remains. 3 ratios with 3 missing large units is type 2, while 3 ratios with 1
        ' missing is not reported.
        strSql = "Insert INTO MissingUnitTemp" & reportID & "(UnitSmallID, MissingType) Select um.UnitSmallID, 2 From UnitLargeMissing" & reportID & _
                 " um, UnitRatioNumber" & reportID & " un Where um.UnitSmallID = un.UnitSmallID AND um.NumberMissing = un.NumberRatio "
        dbUtil.sqlExecute(strSql, objCnn)
        ' Finds small units with no active ratio. The ratio test sits in the ON clause, so the
        ' outer join keeps such units and Count of the ratio column is 0.
        strSql = "Insert INTO MissingUnitTemp" & reportID & "(UnitSmallID, MissingType) Select us.UnitSmallID, 1 From UnitSmall us LEFT OUTER JOIN UnitRatio ur ON " & _
                 " us.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 Group by us.UnitSmallID Having Count(ur.UnitSmallID) = 0 "
        dbUtil.sqlExecute(strSql, objCnn)
        ' Finds type 3 materials, whose small unit does not exist.
        strSql = "Insert INTO MaterialMissingUnitTemp" & reportID & "(MaterialID, MissingType) Select m.MaterialID, 3 From Materials m LEFT OUTER JOIN UnitSmall us ON " & _
                 " m.UnitSmallID = us.UnitSmallID Where m.Deleted = 0 AND us.UnitSmallID IS NULL "
        dbUtil.sqlExecute(strSql, objCnn)


        ' Materials inherit type 1 or 2 from their small unit.
        strSql = "Insert INTO MaterialMissingUnitTemp" & reportID & "(MaterialID, MissingType) Select m.MaterialID, mu.MissingType From Materials m, MissingUnitTemp" & reportID & " mu Where m.Deleted = 0 AND m.UnitSmallID = mu.UnitSmallID "
        dbUtil.sqlExecute(strSql, objCnn)
        ' The joins leave out materials without a matching group and department. Distinct removes
        ' repeated material and type pairs.
        strSql = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
                 " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, m.MaterialCode, m.MaterialName, mu.MissingType From MaterialGroup mg, MaterialDept md, Materials m, " & _
                 "MaterialMissingUnitTemp" & reportID & " mu Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
                 " m.MaterialID = mu.MaterialID AND m.Deleted = 0 " & strOrderingGroup
        vDT = dbUtil.List(strSql, objCnn)

        strSql = "Drop Table If Exists MaterialMissingUnitTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists MissingUnitTemp" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists UnitRatioNumber" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists UnitLargeMissing" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        Return vDT

    End Function
    ''' <summary>
    ''' Returns an opening balance for the movement in-out view, using the same windows as
    ''' InitStockForEachProduct. On the first of the month it returns each type 10 document line
    ''' separately without summing, so the caller must add the rows.
    ''' </summary>
    Public Shared Function InitStockForMovementInOut(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal groupOfInvID As String, _
                    ByVal initBeforeThisDate As Date, _
                    ByVal materialID As Integer, _
                    ByVal langID As Integer) As DataTable
        Dim strSql, strStartDate, strEndDate As String
        If initBeforeThisDate.Day = 1 Then
            strStartDate = FormatDateForMySQL(initBeforeThisDate)
            strSql = "Select dd.ProductID, UnitSmallAmount as InitAmount From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                     " d.DocumentTypeID = 10 AND d.DocumentDate = " & strStartDate & " AND " & _
                     " d.ProductLevelID IN (" & groupOfInvID & ") AND dd.ProductID = " & materialID & " AND" & _
                     " d.DocumentStatus = 2 "
        Else
            strStartDate = FormatDateForMySQL(initBeforeThisDate.AddDays(1 - initBeforeThisDate.Day))
            strEndDate = FormatDateForMySQL(initBeforeThisDate)
            strSql = "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) as InitAmount From Document d, DocDetail dd, " & _
                     "DocumentType dt Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
                     " d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND " & _
                     " dt.LangID = " & langID & " AND dt.ComputerID = 0 AND d.DocumentDate >= " & strStartDate & " AND " & _
                     " d.DocumentDate < " & strEndDate & " AND d.ProductLevelID IN (" & groupOfInvID & ") AND " & _
                     " dd.ProductID = " & materialID & " AND d.DocumentStatus = 2 Group by dd.ProductID "
        End If
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the material's small unit ID and name, or no row when the unit is missing.
    ''' </summary>
    Public Shared Function GetMaterialUnitSmallDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer) As DataTable
        Dim strSql As String
        strSql = " Select us.UnitSmallID, us.UnitSmallName  From Materials m, UnitSmall us  Where m.MaterialID = " & materialID & " AND m.UnitSmallID = us.UnitSmallID "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns all active ratios of the material's small unit, largest UnitSmallRatio first.
    ''' </summary>
    Public Shared Function GetAllMaterialUnitRatioForMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer) As DataTable
        Dim strSql As String

        strSql = " Select m.MaterialID, m.MaterialCode, m.MaterialName, ul.UnitLargeID, ur.UnitSmallID, ul.UnitLargeName, " & _
                 " ur.UnitLargeRatio, ur.UnitSmallRatio, us.UnitSmallName  From UnitLarge ul, UnitRatio ur, UnitSmall us, Materials m  Where m.MaterialID = " & materialID & " AND m.UnitSmallID = us.UnitSmallID AND us.UnitSmallID = ur.UnitSmallID AND " & _
                 " ur.Deleted = 0 AND ur.UnitLargeID = ul.UnitLargeID  Order by ur.UnitSmallRatio DESC "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the program property stored under these fixed arguments.
    ''' CreateStockcardSummaryTempTable compares this form value with STOCKCARDFORM_DOROFORM.
    ''' </summary>
    Public Shared Function DisplayStockForm(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Return GetProgramPropertyValueInDB(dbUtil, objCnn, 3, 1, 13, 0)
    End Function
    ''' <summary>
    ''' Any nonzero property value means True.
    ''' </summary>
    Public Shared Function IsDisplayTemplateCodeInDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim vProp As Integer
        vProp = GetProgramPropertyValueInDB(dbUtil, objCnn, 3, 1, 25, 0)
        If vProp = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' If the query throws, an empty DataTable is returned instead of the exception.
    ''' </summary>
    Public Shared Function GetDocumentTypeGroupEndingColumn(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim vDT As DataTable
        Dim strSql As String

        strSql = "Select * From DocumentTypeGroupStockEndingColumn "
        Try
            vDT = dbUtil.List(strSql, objCnn)
        Catch ex As Exception
            vDT = New DataTable
        End Try

        Return vDT
    End Function
    ''' <summary>
    ''' Returns YearSetting from the first Property row, or 1 when there is none.
    ''' </summary>
    Public Shared Function GetDocumentYearSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim strSql As String
        Dim vDT As DataTable
        strSql = "Select YearSetting From Property "
        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            Return 1
        Else
            Return vDT.Rows(0).Item("YearSetting")
        End If
    End Function
    ''' <summary>
    ''' Takes the time from the database server's Now(). The local clock is used only when the query
    ''' returns no row.
    ''' </summary>
    Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Date
        Dim strSql As String
        Dim vDT As DataTable
        strSql = "Select Now() as CurDateTime "

        vDT = dbUtil.List(strSql, objCnn)
        If vDT.Rows.Count = 0 Then
            Return Now
        Else
            Return vDT.Rows(0).Item("CurDateTime")
        End If

    End Function
    ''' <summary>
    ''' Removes every apostrophe from the message before the usual escaping, then stores it with the
    ''' server's time, so "can't open" is logged as "cant open". No Return is reached, so the
    ''' function yields 0.
    ''' </summary>
    Public Shared Function InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal eMessage As String) As Integer
        Dim strSql, tmpString As String
        ' pos is looked up again after each removal, because deleting a character shifts the later
        ' positions.
        Dim pos As Integer = InStr(eMessage, "'")
        tmpString = eMessage
        While (pos > 0)
            tmpString = Mid(tmpString, 1, pos - 1) & Mid(tmpString, pos + 1)
            pos = InStr(tmpString, "'")
        End While

        strSql = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) " & _
                  "Values ('" & ReplaceSuitableStringForSQL(tmpString) & "', " & FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, objCnn)) & ") "
        dbUtil.sqlExecute(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Lists products sold in the given inventories, or in related master shops, whose recipe uses
    ''' the material with exactly this code and is valid over the whole range. dateFrom and dateTo
    ''' must already be MySQL literals, because they go into the SQL unchanged.
    ''' </summary>
    Public Shared Function ListProductUseThisMaterial(ByVal dbUtil As CDBUtil, _
                            ByVal objCnn As MySqlConnection, _
                            ByVal materialCode As String, _
                            ByVal groupOfInvID As String, _
                            ByVal dateFrom As String, _
                            ByVal dateTo As String) As DataTable
        Dim vDT As DataTable
        Dim intI As Integer
        Dim strSql, strGroupOfInvID As String
        ' Adds inventories linked through master shops. It takes listed inventories that are
        ' standalone or are masters themselves, plus every inventory whose MasterShop equals a
        ' MasterShopLink of a listed one.
        strSql = "Select ProductLevelID  From ProductLevel Where ProductLevelID IN (" & groupOfInvID & ") AND " & _
                 "((MasterShop = 0 AND MasterShopLink = 0) OR (MasterShop <> 0 ))  " & _
                 "UNION Select ProductLevelID  From ProductLevel Where MasterShop IN (Select Distinct MasterShopLink From ProductLevel   Where MasterShopLink <> 0 AND ProductLevelID IN (" & groupOfInvID & ")) "
        vDT = dbUtil.List(strSql, objCnn)
        strGroupOfInvID = ""
        For intI = 0 To vDT.Rows.Count - 1
            strGroupOfInvID = strGroupOfInvID & vDT.Rows(intI).Item("ProductLevelID") & ", "
        Next
        ' Appends the original list after the found IDs, so the IN list never ends in a comma.
        ' Repeated IDs do no harm in IN.
        strGroupOfInvID = strGroupOfInvID & groupOfInvID

        ' A recipe counts only when it started by dateFrom and has no end, or ends on or after
        ' dateTo. Only products with ProductSet 0 or 3 are considered.
        strSql = "Select p.ProductID, p.ProductCode, p.ProductName, m.MaterialID, m.MaterialCode, m.MaterialName, pc.SaleMode, pc.MaterialAmount, " & _
                 " us.UnitSmallID, us.UnitSmallName From Products p, ProductDept pd, ProductGroup pg, PComponentGroup pcg, ProductComponent pc, Materials m, UnitSmall us Where p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND pg.ProductLevelID IN (" & strGroupOfInvID & ") AND " & _
                 " p.ProductID = pcg.ProductID AND p.ProductSet IN (0,3) AND pc.MaterialID = m.MaterialID AND " & _
                 " m.MaterialCode = '" & ReplaceSuitableStringForSQL(materialCode) & "' AND pcg.PGroupID = pc.PGroupID AND pcg.ProductID = pc.ProductID AND " & _
                 " pcg.SaleMode = pc.SaleMode AND m.UnitSmallID = us.UnitSmallID AND " & _
                 " pcg.StartDate <= " & dateFrom & " AND (pcg.EndDate Is NULL OR pcg.EndDate >= " & dateTo & ") Order By p.ProductCode, p.ProductName "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the listed inventories with code and name, sorted by name.
    ''' </summary>
    Public Shared Function ListShopData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvID As String) As DataTable
        Dim strSql As String
        strSql = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where ProductLevelID IN (" & groupOfInvID & ") Order By ProductLevelName "
        Return dbUtil.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Keeps three permanent tables current. GH_CompareWeeklyCount_DocumentForCalculateSummary
    ''' holds approved documents with their update time.
    ''' GH_CompareWeeklyCount_SummaryMaterialPerDocumentType holds unsigned amounts per inventory,
    ''' date, material and type, with the type's sign. GH_CompareWeeklyCount_WeeklyStockCount holds
    ''' one half-month period per inventory with its weekly count document. A default
    ''' calculateStartDate selects incremental mode from the last run; otherwise the given range is
    ''' refreshed. Always returns 0.
    ''' </summary>
    Public Shared Function GH_CalculateDataToSummaryMaterialPerDocumentType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal calculateStartDate As Date, _
                    ByVal calculateEndDate As Date, _
                    ByVal groupOfInvID As String, _
                    ByVal isWriteLog As Boolean, ByVal logFileName As String) As Integer
        Dim dtmLastCalculate, dtmCalculateStartDate, dtmCalculateEndDate, dtmLoopCalculate, dtmUpdateDate, dtmSearchEndDate As Date
        Dim bolExist As Boolean
        Dim strSql, log, strInvID() As String
        Dim vDT As DataTable
        Dim intI, intJ, intCheckGroup, intNoDayForCalculateSummaryData As Integer
        Dim vDTRow() As DataRow
        Dim dtmNow As DateTime
        'Step 1 Calculate Movement by each document type
        'Check for first calculate

        If isWriteLog = True Then
            log = "Start Calculate Summary Material Per DocumentType"
            WriteLogTextFile(log, "", logFileName)
        End If

        'First Step Get Last Calculate Date
        Dim strLastCalculateDate As String
        ' The first config row holds the look-back days and the time of the last incremental run.
        ' A missing row is created with 7 days.
        strSql = "Select * From GH_CompareWeeklyCount_ConfigSetting"
        vDT = dbUtil.List(strSql, objCnn)

        Dim strLastCalculateDateString As String
        ' Takes the server time now; incremental mode stores it as the last run time at the end.
        dtmNow = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn)
        strLastCalculateDateString = FormatDateTimeForMySQL(dtmNow)
        intNoDayForCalculateSummaryData = 0
        dtmLastCalculate = #1/1/2010#
        If vDT.Rows.Count = 0 Then
            'Update Last Calculate Date
            strSql = "INSERT INTO GH_CompareWeeklyCount_ConfigSetting(NoOfDayForCalculateSummaryData) VALUES(7) "
            dbUtil.sqlExecute(strSql, objCnn)
        Else
            intNoDayForCalculateSummaryData = vDT.Rows(0).Item("NoOfDayForCalculateSummaryData")
            If IsDBNull(vDT.Rows(0).Item("LastCalculateStockDateTime")) = False Then
                dtmLastCalculate = vDT.Rows(0).Item("LastCalculateStockDateTime")
            End If
        End If
        ' The start is the last run minus the look-back days, or 7 days when the setting is 0, so
        ' a last run on the 20th gives the 13th. When no run is recorded, the fixed default date
        ' set just above stands in for it.
        If intNoDayForCalculateSummaryData = 0 Then intNoDayForCalculateSummaryData = 7
        dtmLastCalculate = dtmLastCalculate.AddDays(intNoDayForCalculateSummaryData * -1)
        strLastCalculateDate = FormatDateTimeForMySQL(dtmLastCalculate)

        'Check Calculate StartDate and EndDate
        If calculateStartDate <> Nothing Then
            ' Range mode finds the earliest date in the range of a document that is approved but
            ' not yet recorded, or whose UpdateDate is newer than the recorded one. Rebuilding
            ' starts there, so an unchanged range is not rebuilt.
            strSql = "Select Min(d.DocumentDate) as StartCalculateDate From Document d LEFT OUTER JOIN " & _
                     "GH_CompareWeeklyCount_DocumentForCalculateSummary dc ON " & _
                     " d.DocumentID = dc.DocumentID AND d.ShopID = dc.ShopID " & _
                     "Where d.DocumentStatus IN (2,99) AND d.DocumentDate >= " & _
                     FormatDateForMySQL(calculateStartDate) & " AND " & _
                     " d.DocumentDate <= " & FormatDateForMySQL(calculateEndDate) & " AND " & _
                     "((dc.ProductLevelID IS NULL AND d.DocumentStatus = 2) OR " & _
                     "(d.UpdateDate > dc.UpdateDateTime)) "
            If groupOfInvID <> "" Then
                strSql = strSql & " AND d.ProductLevelID IN (" & groupOfInvID & ") "
            End If
            vDT = dbUtil.List(strSql, objCnn)
            ' Min always returns one row; its value is NULL when nothing changed.
            If IsDBNull(vDT.Rows(0).Item("StartCalculateDate")) = False Then
                dtmCalculateStartDate = vDT.Rows(0).Item("StartCalculateDate")
                If isWriteLog = True Then
                    log = "Calculate Data From Start Date : " & Format(dtmCalculateStartDate, "dd MMMM yyyy") & ", End Date : " & Format(calculateEndDate, "dd MMMM yyyy")
                    WriteLogTextFile(log, "", logFileName)
                End If
                ' The two string variables now hold plain dates: the rebuild start and
                ' calculateEndDate, both inclusive.
                strLastCalculateDate = FormatDateForMySQL(dtmCalculateStartDate)
                strLastCalculateDateString = FormatDateForMySQL(calculateEndDate)
                'Clear Summary Data Before Calculate again
                If isWriteLog = True Then
                    log = "Clear Summary Data Before Calculate Summary. "
                    WriteLogTextFile(log, "", logFileName)
                End If

                ' Recorded documents and summaries in the window are deleted and rebuilt rather
                ' than patched. Documents that were edited, or are no longer approved, are
                ' reflected as a result.
                strSql = "Delete From GH_CompareWeeklyCount_DocumentForCalculateSummary Where DocumentDate >= " & strLastCalculateDate & _
                    " AND DocumentDate <= " & strLastCalculateDateString & " "
                If groupOfInvID <> "" Then
                    strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
                End If
                dbUtil.sqlExecute(strSql, objCnn)
                If isWriteLog = True Then
                    log = "Insert Document Data. "
                    WriteLogTextFile(log, "", logFileName)
                End If
                strSql = "Insert INTO GH_CompareWeeklyCount_DocumentForCalculateSummary(DocumentID, ShopID, " & _
                         "ProductLevelID, DocumentDate, DocumentTypeID, UpdateDateTime) " & _
                         "Select d.DocumentID, d.ShopID, d.ProductLevelID, d.DocumentDate, d.DocumentTypeID, " & _
                         "d.UpdateDate From Document d " & _
                         "Where d.DocumentStatus = 2 AND " & _
                         "d.DocumentDate >= " & strLastCalculateDate & " AND " & _
                         "d.DocumentDate <= " & strLastCalculateDateString & " "
                If groupOfInvID <> "" Then
                    strSql = strSql & " AND d.ProductLevelID IN (" & groupOfInvID & ") "
                End If
                dbUtil.sqlExecute(strSql, objCnn)

                strSql = "Delete From GH_CompareWeeklyCount_SummaryMaterialPerDocumentType Where DocumentDate >= " & strLastCalculateDate & _
                    " AND DocumentDate <= " & strLastCalculateDateString
                If groupOfInvID <> "" Then
                    strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
                End If
                dbUtil.sqlExecute(strSql, objCnn)

                ' Sums amounts unsigned and stores the type's MovementInStock next to them for
                ' readers to apply. Types with MovementInStock 0 are kept only for 17 and 30.
                strSql = "Insert INTO GH_CompareWeeklyCount_SummaryMaterialPerDocumentType(ProductLevelID, " & _
                         "DocumentDate, MaterialID, DocumentTypeID, UnitSmallAmount, MovementInStock) " & _
                         "Select d.ProductLevelID, d.DocumentDate, dd.ProductID, d.DocumentTypeID, " & _
                         "Sum(UnitSmallAmount) as UnitSmallAmount, dt.MovementInStock " & _
                         "From GH_CompareWeeklyCount_DocumentForCalculateSummary d, " & _
                         "DocDetail dd, DocumentType dt Where d.DocumentID = dd.DocumentID AND " & _
                         "d.ShopID = dd.ShopID AND d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND " & _
                        " dt.LangID = 1 AND dt.ComputerID = 0 AND d.DocumentDate >= " & strLastCalculateDate & " AND " & _
                         "d.DocumentDate <= " & strLastCalculateDateString & " AND " & _
                         " ((dt.MovementInStock <> 0) OR (dt.MovementInStock = 0 AND dt.DocumentTypeID IN (17,30))) "

                If groupOfInvID <> "" Then
                    strSql = strSql & " AND d.ProductLevelID IN (" & groupOfInvID & ") "
                End If
                strSql = strSql & " Group By d.ProductLevelID, d.DocumentDate, dd.ProductID, d.DocumentTypeID, dt.MovementInStock "
                dbUtil.sqlExecute(strSql, objCnn)

                If isWriteLog = True Then
                    log = "Update Last Calculate Date For Summary Material Per DocumentType Start Date : " & _
                    Format(dtmCalculateStartDate, "dd MMMM yyyy") & _
                    ", End Date : " & Format(calculateEndDate, "dd MMMM yyyy")
                    WriteLogTextFile(log, "", logFileName)
                End If
            Else
                ' When nothing changed there is no rebuild, but the half-month periods below are
                ' still refreshed.
                If isWriteLog = True Then
                    log = "No Calculate Data From StartDate : " & Format(calculateStartDate, "dd MMMM yyyy") & _
                    ", EndDate : " & Format(calculateEndDate, "dd MMMM yyyy")
                    WriteLogTextFile(log, "", logFileName)
                End If
            End If
        Else
            'Get Min Calculate Start Date
            strSql = "Select Min(DocumentDate) as StartCalculateDate From Document Where UpdateDate >= " & strLastCalculateDate & " AND " & _
                     "DocumentStatus IN (2,99) "
            ' Incremental mode finds the earliest date of any document with status 2 or 99 that
            ' was updated since the look-back start.
            If groupOfInvID <> "" Then
                strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
            End If
            vDT = dbUtil.List(strSql, objCnn)
            ' A recently updated document with an older date moves the start back. A document
            ' dated the 2nd and updated yesterday makes the rebuild start on the 2nd instead of
            ' the 13th.
            If IsDBNull(vDT.Rows(0).Item("StartCalculateDate")) = False Then
                dtmCalculateStartDate = vDT.Rows(0).Item("StartCalculateDate")
                If dtmCalculateStartDate < dtmLastCalculate Then
                    dtmLastCalculate = dtmCalculateStartDate
                End If
            End If

            If isWriteLog = True Then
                log = "Calculate Data From Date : " & Format(dtmLastCalculate, "dd MMMM yyyy")
                WriteLogTextFile(log, "", logFileName)
            End If
            strLastCalculateDate = FormatDateForMySQL(dtmLastCalculate)

            'Clear Summary Data Before Calculate again
            If isWriteLog = True Then
                log = "Clear Summary Data Before Calculate Summary. "
                WriteLogTextFile(log, "", logFileName)
            End If

            ' With no upper bound, everything from the start date onward is replaced.
            strSql = "Delete From GH_CompareWeeklyCount_DocumentForCalculateSummary Where DocumentDate >= " & strLastCalculateDate
            If groupOfInvID <> "" Then
                strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
            End If
            dbUtil.sqlExecute(strSql, objCnn)

            If isWriteLog = True Then
                log = "Insert Document Data. "
                WriteLogTextFile(log, "", logFileName)
            End If

            strSql = "Insert INTO GH_CompareWeeklyCount_DocumentForCalculateSummary(DocumentID, ShopID, " & _
                     "ProductLevelID, DocumentDate, DocumentTypeID, UpdateDateTime) " & _
                     "Select d.DocumentID, d.ShopID, d.ProductLevelID, d.DocumentDate, d.DocumentTypeID, " & _
                     "d.UpdateDate From Document d " & _
                     "Where d.DocumentStatus = 2 AND " & _
                     "d.DocumentDate >= " & strLastCalculateDate
            If groupOfInvID <> "" Then
                strSql = strSql & " AND d.ProductLevelID IN (" & groupOfInvID & ") "
            End If
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Delete From GH_CompareWeeklyCount_SummaryMaterialPerDocumentType Where DocumentDate >= " & strLastCalculateDate
            If groupOfInvID <> "" Then
                strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
            End If
            dbUtil.sqlExecute(strSql, objCnn)

            If isWriteLog = True Then
                log = "Insert Summary Data. "
                WriteLogTextFile(log, "", logFileName)
            End If

            strSql = "Insert INTO GH_CompareWeeklyCount_SummaryMaterialPerDocumentType(ProductLevelID, " & _
                     "DocumentDate, MaterialID, DocumentTypeID, UnitSmallAmount, MovementInStock) " & _
                     "Select d.ProductLevelID, d.DocumentDate, dd.ProductID, d.DocumentTypeID, " & _
                     "Sum(UnitSmallAmount) as UnitSmallAmount, dt.MovementInStock " & _
                     "From GH_CompareWeeklyCount_DocumentForCalculateSummary d, " & _
                     "DocDetail dd, DocumentType dt Where d.DocumentID = dd.DocumentID AND " & _
                     "d.ShopID = dd.ShopID AND d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND " & _
                    " dt.LangID = 1 AND dt.ComputerID = 0 AND d.DocumentDate >= " & strLastCalculateDate & " AND " & _
                    " ((dt.MovementInStock <> 0) OR (dt.MovementInStock = 0 AND dt.DocumentTypeID IN (17,30))) "
            If groupOfInvID <> "" Then
                strSql = strSql & " AND d.ProductLevelID IN (" & groupOfInvID & ") "
            End If
            strSql = strSql & " Group By d.ProductLevelID, d.DocumentDate, dd.ProductID, d.DocumentTypeID, dt.MovementInStock "
            dbUtil.sqlExecute(strSql, objCnn)

            If isWriteLog = True Then
                log = "Update Last Calculate Date For Summary Material Per DocumentType"
                WriteLogTextFile(log, "", logFileName)
            End If

            'Update Last Calculate Date
            strSql = "Update GH_CompareWeeklyCount_ConfigSetting Set LastCalculateStockDateTime = " & strLastCalculateDateString & " "
            ' Only incremental mode records the run time; range mode leaves it unchanged.
            dbUtil.sqlExecute(strSql, objCnn)
        End If

        ' Periods are rebuilt from the first of the month before the start. In range mode the loop
        ' stops at the first of the month after calculateEndDate's month. A start on the 10th of
        ' month M and an end in month M+1 therefore cover months M-1 to M+1. In incremental mode
        ' the loop stops at today's date.
        If calculateStartDate <> Nothing Then

            dtmLastCalculate = calculateStartDate.AddMonths(-1)
            dtmLastCalculate = dtmLastCalculate.AddDays(1 - dtmLastCalculate.Day)
            strLastCalculateDate = FormatDateForMySQL(dtmLastCalculate)

            dtmLoopCalculate = calculateEndDate.AddMonths(1)
            dtmLoopCalculate = dtmLoopCalculate.AddDays(1 - dtmLoopCalculate.Day)
        Else
            dtmLastCalculate = dtmLastCalculate.AddMonths(-1)
            dtmLastCalculate = dtmLastCalculate.AddDays(1 - dtmLastCalculate.Day)
            strLastCalculateDate = FormatDateForMySQL(dtmLastCalculate)

            dtmLoopCalculate = dtmNow.Date
        End If
        strLastCalculateDateString = FormatDateForMySQL(dtmLoopCalculate)

        'Clear StockcardWeeklyCount Data
        strSql = "Delete From GH_CompareWeeklyCount_WeeklyStockCount Where StockCountWeekDate > " & strLastCalculateDate & _
                    " AND StockCountWeekDate <= " & strLastCalculateDateString
        ' Deletes existing periods keyed after the start date and up to the loop limit before they
        ' are rebuilt. Key dates are the 15th or the month's last day, so they never equal the
        ' start, which is a first of month.
        If groupOfInvID <> "" Then
            strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
        End If
        dbUtil.sqlExecute(strSql, objCnn)

        If isWriteLog = True Then
            log = "Check Weekly Stock for all shop after " & Format(dtmLastCalculate, "dd MMMM yyyy")
            WriteLogTextFile(log, "", logFileName)
        End If

        ' Works month by month. Each month gets two periods, days 1 to 15 and days 16 to month
        ' end, both handled in one pass of the inner loop.
        While dtmLastCalculate.Date < dtmLoopCalculate
            For intCheckGroup = 0 To 1
                Select Case intCheckGroup
                    ' First half: keyed and dated on the 15th. The weekly count is looked for from
                    ' the 15th up to, but not including, the last day of the month.
                    Case 0
                        'Check for first 1 - 15 document
                        dtmCalculateStartDate = New Date(dtmLastCalculate.Year, dtmLastCalculate.Month, 1)
                        dtmCalculateEndDate = New Date(dtmLastCalculate.Year, dtmLastCalculate.Month, 15)
                        dtmUpdateDate = dtmCalculateEndDate
                        dtmSearchEndDate = dtmCalculateStartDate.AddMonths(1).AddDays(-1)
                    ' Second half: keyed on the month's last day. The count is looked for from
                    ' that day up to, but not including, the 15th of the next month. For a 30-day
                    ' month the two windows are the 15th to the 29th and the 30th to the 14th.
                    Case 1
                        'Check for 16 - end of month document
                        dtmCalculateStartDate = New Date(dtmLastCalculate.Year, dtmLastCalculate.Month, 16)
                        dtmCalculateEndDate = New Date(dtmLastCalculate.Year, dtmLastCalculate.Month, 1)
                        dtmCalculateEndDate = dtmCalculateEndDate.AddMonths(1).AddDays(-1)
                        dtmUpdateDate = dtmCalculateEndDate
                        dtmSearchEndDate = dtmCalculateStartDate.AddMonths(1).AddDays(-1)
                End Select

                ' Adds AlreadyProcess as a 0 column, so the loops below can mark documents that
                ' are already assigned to a period.
                strSql = "Select d.*, 0 as AlreadyProcess From Document d Where DocumentTypeID = " & DOCUMENTTYPE_WEEKLYSTOCK & " AND " & _
                                                     "DocumentStatus = 2 AND " & _
                                                     " DocumentDate >= " & FormatDateForMySQL(dtmUpdateDate) & " AND " & _
                                                     "DocumentDate < " & FormatDateForMySQL(dtmSearchEndDate) & " "
                If groupOfInvID <> "" Then
                    strSql = strSql & " AND ProductLevelID IN (" & groupOfInvID & ") "
                End If
                strSql = strSql & "Order By ProductLevelID, DocumentDate "
                vDT = dbUtil.List(strSql, objCnn)

                ' Splits, trims and deduplicates the inventory list, so "3, 5,3" gives 3 and 5.
                Dim shopArr() As String
                shopArr = New String() {}
                If groupOfInvID <> "" Then
                    strInvID = Split(groupOfInvID, ",")
                    For intI = 0 To strInvID.Length - 1
                        bolExist = False
                        For intJ = 0 To shopArr.Length - 1
                            If shopArr(intJ) = Trim(strInvID(intI)) Then
                                'this shop is already chosen
                                bolExist = True
                                Exit For
                            End If
                        Next
                        If bolExist = False Then
                            ReDim Preserve shopArr(UBound(shopArr) + 1)
                            shopArr(UBound(shopArr)) = Trim(strInvID(intI))
                        End If
                    Next
                End If

                ' Without an inventory list, each inventory with a count in the window gets one
                ' period row holding its earliest count document, since rows are sorted by
                ' inventory and date. All its rows are then marked so the inventory is not
                ' inserted twice.
                If shopArr.Length = 0 Then
                    For intI = 0 To vDT.Rows.Count - 1
                        If vDT.Rows(intI).Item("AlreadyProcess") = 0 Then
                            vDTRow = vDT.Select("ProductLevelID = " & vDT.Rows(intI).Item("ProductLevelID") & " AND AlreadyProcess = 0 ")
                            If vDTRow.Length > 0 Then
                                strSql = "Insert INTO GH_CompareWeeklyCount_WeeklyStockCount(ProductLevelID, " & _
                                "StockCountWeekDate, ForStockCardStartDate, ForStockCardEndDate, DocumentID, ShopID, DocumentDate) " & _
                                "VALUES(" & vDTRow(0).Item("ProductLevelID") & ", " & _
                                FormatDateForMySQL(dtmUpdateDate) & ", " & _
                                FormatDateForMySQL(dtmCalculateStartDate) & ", " & _
                                FormatDateForMySQL(dtmCalculateEndDate) & ", " & _
                                vDTRow(0).Item("DocumentID") & ", " & _
                                vDTRow(0).Item("ShopID") & ", " & _
                                FormatDateForMySQL(vDTRow(0).Item("DocumentDate")) & ") "
                                dbUtil.sqlExecute(strSql, objCnn)
                                For intJ = 0 To vDTRow.Length - 1
                                    vDTRow(intJ).Item("AlreadyProcess") = 1
                                Next
                            End If
                        End If
                    Next
                Else
                    ' With a list, every listed inventory gets a period row holding its earliest
                    ' count document in the window.
                    For intI = 0 To shopArr.Length - 1
                        vDTRow = vDT.Select("ProductLevelID = " & Trim(shopArr(intI)) & " AND AlreadyProcess = 0 ")
                        If vDTRow.Length > 0 Then
                            strSql = "Insert INTO GH_CompareWeeklyCount_WeeklyStockCount(ProductLevelID, " & _
                            "StockCountWeekDate, ForStockCardStartDate, ForStockCardEndDate, DocumentID, ShopID, DocumentDate) " & _
                            "VALUES(" & vDTRow(0).Item("ProductLevelID") & ", " & _
                            FormatDateForMySQL(dtmUpdateDate) & ", " & _
                            FormatDateForMySQL(dtmCalculateStartDate) & ", " & _
                            FormatDateForMySQL(dtmCalculateEndDate) & ", " & _
                            vDTRow(0).Item("DocumentID") & ", " & _
                            vDTRow(0).Item("ShopID") & ", " & _
                            FormatDateForMySQL(vDTRow(0).Item("DocumentDate")) & ") "
                            dbUtil.sqlExecute(strSql, objCnn)
                            For intJ = 0 To vDTRow.Length - 1
                                vDTRow(intJ).Item("AlreadyProcess") = 1
                            Next
                        Else
                            'Insert only stock date without document information
                            strSql = "Insert INTO GH_CompareWeeklyCount_WeeklyStockCount(ProductLevelID, " & _
                            "StockCountWeekDate, ForStockCardStartDate, ForStockCardEndDate, DocumentID, ShopID, DocumentDate) " & _
                            "VALUES(" & Trim(shopArr(intI)) & ", " & _
                            FormatDateForMySQL(dtmUpdateDate) & ", " & _
                            FormatDateForMySQL(dtmCalculateStartDate) & ", " & _
                            FormatDateForMySQL(dtmCalculateEndDate) & ", 0, 0, " & _
                            FormatDateForMySQL(dtmUpdateDate) & ") "
                            ' An inventory with no count document gets DocumentID 0 and ShopID 0,
                            ' with the key date as DocumentDate.
                            dbUtil.sqlExecute(strSql, objCnn)
                        End If
                    Next
                End If
            Next
            ' dtmLastCalculate is always the first of a month at this point, so adding a month
            ' keeps it on the first.
            dtmLastCalculate = dtmLastCalculate.AddMonths(1)
        End While

        If isWriteLog = True Then
            log = "Finish Calculate Summary Material Per DocumentType"
            WriteLogTextFile(log, " ", logFileName)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Builds the per-report tables of the weekly stock-count comparison: the periods to compare,
    ''' the materials to show, opening balances per period, and movement per period and
    ''' document-type group. It reuses CreateStockcardSummaryTempTable for the selection, unit and
    ''' column tables, so cleanup needs DropStockcardSummaryTempTable as well as
    ''' DropGHStockcardSummaryTempTable. Always returns 0.
    ''' </summary>
    Public Shared Function GH_CreateStockcardWeeklyCountSummaryTempTable(ByVal dbUtil As CDBUtil, _
                    ByVal objCnn As MySqlConnection, _
                    ByVal isForSummaryCompareReport As Boolean, _
                    ByVal stockCounDocTypeID As Integer, _
                    ByVal groupOfInvID As String, _
                    ByVal dateFrom As Date, _
                    ByVal dateTo As Date, _
                    ByVal langID As Integer, _
                    ByVal reportID As String, _
                    ByVal orderType As Integer, _
                    ByVal orderGroup As Integer, _
                    ByVal orderDept As Integer, _
                    ByVal orderMaterial As Integer) As Integer

        Dim strDateFrom, strDateTo, strSql, strStockCountTableName As String

        strDateFrom = FormatDateForMySQL(dateFrom)
        strDateTo = FormatDateForMySQL(dateTo)

        strSql = "Drop Table If Exists GHStockInventoryAndDate" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists GHStockInventoryAndDate" & reportID & " (ProductLevelID int NOT NULL, " & _
                 "StockCountWeekDate date, StockStartDate date, StockEndDate date, " & _
                 " StockCountDocumentID int NOT NULL, StockCountShopID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' The summary comparison takes every period whose key date falls in the range. Otherwise
        ' only the periods of the earliest key date in the range are taken, for all listed
        ' inventories.
        If isForSummaryCompareReport = True Then
            strSql = "Insert INTO GHStockInventoryAndDate" & reportID & "(ProductLevelID, " & _
                     "StockCountWeekDate, StockStartDate, StockEndDate, " & _
                     " StockCountDocumentID, StockCountShopID) " & _
                     "Select ProductLevelID, StockCountWeekDate, " & _
                     "ForStockCardStartDate, ForStockCardEndDate, " & _
                     "DocumentID, ShopID " & _
                     "From GH_CompareWeeklyCount_WeeklyStockCount Where " & _
                     "StockCountWeekDate >= " & strDateFrom & " AND " & _
                     "StockCountWeekDate <= " & strDateTo & " AND " & _
                     "ProductLevelID IN (" & groupOfInvID & ") "
            dbUtil.sqlExecute(strSql, objCnn)
        Else
            strSql = "Insert INTO GHStockInventoryAndDate" & reportID & "(ProductLevelID, " & _
                     "StockCountWeekDate, StockStartDate, StockEndDate, " & _
                     " StockCountDocumentID, StockCountShopID) " & _
                     "Select ProductLevelID, StockCountWeekDate, " & _
                     "ForStockCardStartDate, ForStockCardEndDate, " & _
                     "DocumentID, ShopID " & _
                     "From GH_CompareWeeklyCount_WeeklyStockCount Where " & _
                     "ProductLevelID IN (" & groupOfInvID & ") AND " & _
                     "StockCountWeekDate = (Select Min(StockCountWeekDate) as OnlyStockCountWeekDate " & _
                     "              From GH_CompareWeeklyCount_WeeklyStockCount " & _
                     "              Where StockCountWeekDate >= " & strDateFrom & " AND " & _
                     "StockCountWeekDate <= " & strDateTo & " AND " & _
                     "ProductLevelID IN (" & groupOfInvID & ")) "
            dbUtil.sqlExecute(strSql, objCnn)
        End If

        'Select Material For Insert Movement Summary Value
        strSql = "Drop Table If Exists GHStockSelectMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists GHStockSelectMaterial" & reportID & " (MaterialID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Selects materials that have a summary row of document type stockCounDocTypeID on the
        ' date of a period's count document.
        strSql = "Insert INTO GHStockSelectMaterial" & reportID & "(MaterialID) Select Distinct " & _
                 "MaterialID From GH_CompareWeeklyCount_WeeklyStockCount d, " & _
                 "GH_CompareWeeklyCount_SummaryMaterialPerDocumentType dd " & _
                 "Where d.StockCountWeekDate >= " & strDateFrom & " AND " & _
                 "d.StockCountWeekDate <= " & strDateTo & " AND " & _
                 "d.ProductLevelID IN (" & groupOfInvID & ") AND " & _
                 " d.DocumentDate = dd.DocumentDate AND " & _
                  "dd.ProductLevelID = d.ProductLevelID AND dd.DocumentTypeID = " & stockCounDocTypeID

        dbUtil.sqlExecute(strSql, objCnn)

        If stockCounDocTypeID = DOCUMENTTYPE_WEEKLYSTOCK Then
            strStockCountTableName = "WeeklyStockMaterial"
        Else
            strStockCountTableName = "DailyStockMaterial"
        End If
        ' Adds materials on the weekly or daily stock list of the listed inventories that are not
        ' yet selected.
        strSql = "Insert INTO GHStockSelectMaterial" & reportID & "(MaterialID) Select " & _
                 "Distinct s.MaterialID From " & strStockCountTableName & " s LEFT OUTER JOIN GHStockSelectMaterial" & reportID & _
                 " sm ON s.MaterialID = sm.MaterialID " & _
                 "Where ProductLevelID IN (" & groupOfInvID & ") AND sm.MaterialID IS NULL "
        dbUtil.sqlExecute(strSql, objCnn)


        'Create Summary Movement Temp Table for group of shop
        CreateStockcardSummaryTempTable(dbUtil, objCnn, VIEWSTOCKTYPE_GROUPBYMATERIALGROUPINDB, _
                                           STOCKCARDFORM_DEFAULT, GlobalVariable.LISTMATERIAL_ALL, stockCounDocTypeID, _
                                           ViewStockCardType.Summary, _
                                           groupOfInvID, dateFrom, _
                                           dateTo, -1, -1, "", 0, 0, _
                                           langID, reportID, False, 0, 0, 0, 0, "GHStockSelectMaterial" & reportID, True)

        ' The CreateStockcardSummaryTempTable call above builds StockcardSelectMaterial from
        ' GHStockSelectMaterial with database grouping and skips balances and movements. It leaves
        ' StockcardSelectMaterial, StockSelectMaterialUnit and StockcardDocumentTypeGroup for this
        ' reportID.
        strSql = "Drop Table If Exists GH_StockcardInitAmount" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists GH_StockcardInitAmount" & reportID & " (ProductLevelID int NOT NULL, " & _
                 "StockCountWeekDate date, MaterialID int NOT NULL, InitAmount decimal(18,4)); "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "ALTER TABLE GH_StockcardInitAmount" & reportID & " ADD INDEX  StockcardInitAmount" & reportID & "Index (ProductLevelID, StockCountWeekDate, MaterialID);"
        dbUtil.sqlExecute(strSql, objCnn)

        ' Builds the opening balance per inventory, period and material from the summary table,
        ' signed with MovementInStock. A period starting on the 1st takes the type 10 rows dated
        ' on the 1st. A period starting on the 16th takes every row from days 1 to 15 of the same
        ' month.
        strSql = "Insert INTO GH_StockcardInitAmount" & reportID & "(ProductLevelID, " & _
                 "StockCountWeekDate, MaterialID, InitAmount) Select d.ProductLevelID, " & _
                 "d.StockCountWeekDate, dd.MaterialID, Sum(dd.MovementInStock * UnitSmallAmount) " & _
                 "From GHStockInventoryAndDate" & reportID & " d, GH_CompareWeeklyCount_SummaryMaterialPerDocumentType dd, " & _
                 " StockcardSelectMaterial" & reportID & " m " & _
                 "Where d.ProductLevelID = dd.ProductLevelID AND " & _
                 "m.MaterialID = dd.MaterialID AND " & _
                 "((Day(d.StockStartDate) = 1 AND dd.DocumentTypeID = 10 AND Day(dd.DocumentDate) = 1) OR " & _
                 " (Day(d.StockStartDate) <> 1 AND Day(dd.DocumentDate) < Day(d.StockStartDate))) AND " & _
                 " Month(d.StockStartDate) = Month(dd.DocumentDate) AND Year(d.StockStartDate) = Year(dd.DocumentDate) " & _
                 "Group by d.ProductLevelID, d.StockCountWeekDate, dd.MaterialID "
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Drop Table If Exists GH_StockcardView" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists GH_StockcardView" & reportID & " (ProductLevelID int NOT NULL, " & _
                 "StockCountWeekDate Date, MaterialID int NOT NULL, " & _
                 "MovementAmount decimal(18,4), DocumentTypeGroupID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "ALTER TABLE GH_StockcardView" & reportID & " ADD INDEX StockcardView" & reportID & "Index (ProductLevelID, StockCountWeekDate, MaterialID, DocumentTypeGroupID); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Builds movement per inventory, period, material and group from summary rows dated from
        ' the period start to its end, both inclusive. Amounts are signed, types without a group
        ' get -99, and transfer-stock is left out.
        strSql = "Insert INTO GH_StockcardView" & reportID & "(ProductLevelID, StockCountWeekDate, " & _
                 "MaterialID, MovementAmount, DocumentTypeGroupID) Select d.ProductLevelID, d.StockCountWeekDate, " & _
                 "dd.MaterialID, Sum(dd.MovementInStock * UnitSmallAmount), " & _
                 "  IF (dtg.DocumentTypeGroupID IS NULL, -99, dtg.DocumentTypeGroupID) From GHStockInventoryAndDate" & reportID & " d INNER JOIN GH_CompareWeeklyCount_SummaryMaterialPerDocumentType dd ON  " & _
                 " d.ProductLevelID = dd.ProductLevelID AND dd.DocumentDate >= d.StockStartDate AND dd.DocumentDate <= " & _
                 "d.StockEndDate " & _
                 " INNER JOIN StockcardSelectMaterial" & reportID & " m ON dd.MaterialID = m.MaterialID " & _
                 " LEFT OUTER JOIN DocumentTypeGroupValue dtg ON dtg.DocumentTypeID = dd.DocumentTypeID " & _
                 "Where dd.DocumentTypeID NOT IN (" & DOCUMENTTYPE_TRANSFERSTOCK & ") " & _
                 "Group by d.ProductLevelID, d.StockCountWeekDate, dd.MaterialID, dtg.DocumentTypeGroupID "
        dbUtil.sqlExecute(strSql, objCnn)
        Return 0
    End Function
    ''' <summary>
    ''' Drops only the GH tables; the tables made by CreateStockcardSummaryTempTable need
    ''' DropStockcardSummaryTempTable. No Return is reached, so the function yields 0.
    ''' </summary>
    Public Shared Function DropGHStockcardSummaryTempTable(ByVal dbUtil As CDBUtil, _
                    ByVal objCnn As MySqlConnection, _
                    ByVal reportID As String) As Integer
        Dim strSql As String
        'Drop Temp Table
        strSql = "Drop Table If Exists GH_StockcardInitAmount" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists GH_StockcardView" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Drop Table If Exists GHStockInventoryAndDate" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns one row per selected material and active unit ratio, in report order with the
    ''' largest ratio first. No opening balance is attached here.
    ''' </summary>
    Public Shared Function GH_ListMaterialDetailForCompareStock(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String) As DataTable
        Dim strSql As String
        strSql = "Select Distinct ssm.*, us.UnitSmallID," & _
                                 " us.UnitSmallName, ul.UnitLargeID, ul.UnitLargeName, ur.UnitLargeRatio, ur.UnitSmallRatio From StockcardSelectMaterial" & reportID & " ssm JOIN Materials m ON ssm.MaterialID = m.MaterialID " & _
                                 " JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID JOIN UnitRatio ur ON us.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 " & _
                                 " JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID Order by ssm.MaterialOrdering, ur.UnitSmallRatio DESC "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns one row per count key date, with the earliest period start and end among the
    ''' inventories.
    ''' </summary>
    Public Shared Function GH_ListStockCountDate(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String) As DataTable
        Dim strSql As String
        strSql = "Select sd.StockcountWeekDate, Min(StockStartDate) as StockStartDate, " & _
                 "Min(StockEndDate) as StockEndDate " & _
                 "From GHStockInventoryAndDate" & reportID & " sd " & _
                 "Group By sd.StockCountWeekDate Order By StockCountWeekDate, StockStartDate "
        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the opening balances with the key date split into day, month and year, for matching
    ''' report columns.
    ''' </summary>
    Public Shared Function GH_StockcardInitAmount(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String) As DataTable

        Dim strSql As String
        strSql = "Select s.*, Day(s.StockCountWeekDate) as StockCountDay, " & _
                 "Month(s.StockCountWeekDate) as StockCountMonth, " & _
                 " Year(s.StockCountWeekDate) as StockCountYear " & _
                 "From GH_StockcardInitAmount" & reportID & " s Order by s.MaterialID, s.StockCountWeekDate "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the group compared with the stock count and fills docTypeGroupForWaste from the
    ''' comma-separated waste setting. Parts that are not numeric are skipped, so "4, x,7" gives 4
    ''' and 7. Without a config row it returns -1 and leaves the array empty.
    ''' </summary>
    Public Shared Function GH_GetDocumentTypeGroupForCompare(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByRef docTypeGroupForWaste() As Integer) As Integer
        Dim vDT As DataTable
        Dim strSql As String
        strSql = "Select DocumentTypeGroupForCompareWithStockCount, " & _
                 "DocumentTypeGroupForWasteAmount From GH_CompareWeeklyCount_ConfigSetting "
        vDT = dbUtil.List(strSql, objCnn)
        ReDim docTypeGroupForWaste(-1)
        If vDT.Rows.Count = 0 Then
            Return -1
        End If

        ' A NULL setting becomes "", so Split yields a single empty part, IsNumeric rejects it,
        ' and the array stays empty.
        If IsDBNull(vDT.Rows(0).Item("DocumentTypeGroupForWasteAmount")) = True Then
            vDT.Rows(0).Item("DocumentTypeGroupForWasteAmount") = ""
        End If

        Dim strTypeGroup() As String
        Dim intType As Integer
        strTypeGroup = Split(vDT.Rows(0).Item("DocumentTypeGroupForWasteAmount"), ",")
        For intType = 0 To strTypeGroup.Length - 1
            If IsNumeric(strTypeGroup(intType)) = True Then
                ReDim Preserve docTypeGroupForWaste(UBound(docTypeGroupForWaste) + 1)
                docTypeGroupForWaste(UBound(docTypeGroupForWaste)) = strTypeGroup(intType)
            End If
        Next


        Return vDT.Rows(0).Item("DocumentTypeGroupForCompareWithStockCount")
    End Function
    ''' <summary>
    ''' Returns movement per period, material and report column, inner-joined so only existing
    ''' amounts appear. Rows sort by key date, report order and column order.
    ''' </summary>
    Public Shared Function GH_StockcardMovementAmountDetail(ByVal dbUtil As CDBUtil, _
                ByVal objCnn As MySqlConnection, _
                ByVal reportID As String) As DataTable
        Dim strSql As String
        strSql = "Select ssm.MaterialOrdering, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.*, " & _
                 " Day(sv.StockCountWeekDate) as StockCountDay, " & _
                 "Month(sv.StockCountWeekDate) as StockCountMonth, " & _
                 " Year(sv.StockCountWeekDate) as StockCountYear From StockcardSelectMaterial" & reportID & " ssm JOIN StockcardDocumentTypeGroup" & reportID & " dtg ON " & _
                 " dtg.Ordering >= 0 JOIN GH_StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                 "  sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Order by sv.StockCountWeekDate, ssm.MaterialOrdering, dtg.Ordering "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the same data for the sale groups, which have Ordering -1 in the base
    ''' DocumentTypeGroup table.
    ''' </summary>
    Public Shared Function GH_StockcardSaleAmountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal reportID As String) As DataTable
        Dim strSql As String
        strSql = "Select ssm.MaterialOrdering, dtg.DocumentTypeGroupID, dtg.ActualCost, sv.*, " & _
                 " Day(sv.StockCountWeekDate) as StockCountDay, " & _
                   "Month(sv.StockCountWeekDate) as StockCountMonth, " & _
                   " Year(sv.StockCountWeekDate) as StockCountYear From StockcardSelectMaterial" & reportID & " ssm JOIN DocumentTypeGroup dtg ON " & _
                   " dtg.Ordering = -1 JOIN GH_StockcardView" & reportID & " sv ON sv.MaterialID = ssm.MaterialID AND " & _
                   "  sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID Order by sv.StockCountWeekDate, ssm.MaterialOrdering, dtg.Ordering "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' Returns the stock-count document lines for each period whose DocumentID and ShopID match a
    ''' stored document, with ProductID also returned as MaterialID.
    ''' </summary>
    Public Shared Function GH_StockCountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal reportID As String) As DataTable
        Dim strSql As String
        strSql = "Select d.DocumentDate, d.Remark, s.StockCountWeekDate, s.ProductLevelID, dd.*, " & _
                 "dd.ProductID as MaterialID, Day(s.StockCountWeekDate) as StockCountDay, " & _
                 " Month(s.StockCountWeekDate) as StockCountMonth, " & _
                 "Year(s.StockCountWeekDate) as StockCountYear " & _
                 "From GHStockInventoryAndDate" & reportID & " s, Document d, DocDetail dd Where " & _
                 "s.StockCountDocumentID = d.DocumentID AND " & _
                 "s.StockCountShopID = d.ShopID AND " & _
                 " d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID Order by MaterialID, s.StockCountWeekDate "

        Return dbUtil.List(strSql, objCnn)
    End Function
    ''' <summary>
    ''' For one inventory, returns the signed stock of each selected material from dateFrom to
    ''' dateTo, both days inclusive, next to its line in the stock-count document being edited in
    ''' DocDetailTemp. Materials without documents get a NULL CurrentStockSmallAmount, and materials
    ''' not in the document get NULL document columns. UpdateInDB starts at 0 for the caller to set.
    ''' </summary>
    Public Shared Function GetCurrentStockForCompareInStockCount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal invID As String, _
                ByVal dateFrom As Date, _
                ByVal dateTo As Date, _
                ByVal stockCountDocID As Integer, _
                ByVal stockCountDocShopID As Integer, _
                ByVal langID As Integer, _
                ByVal reportID As String) As DataTable
        Dim strSql As String

        strSql = "Drop Table If Exists CurrentStockMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "Create Table If Not Exists CurrentStockMaterial" & reportID & " (MaterialID int NOT NULL, " & _
                 "CurrentStockSmallAmount decimal(18,4), UnitSmallID int NOT NULL) CHARSET=UTF8 ; "
        dbUtil.sqlExecute(strSql, objCnn)
        strSql = "ALTER TABLE CurrentStockMaterial" & reportID & " ADD INDEX  StockcardSelectMaterial" & reportID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "INSERT INTO CurrentStockMaterial" & reportID & _
                 "(MaterialID, CurrentStockSmallAmount, UnitSmallID) " & _
                 "Select m.MaterialID, Sum(dd.UnitSmallAmount * dt.MovementInStock) as CurrentStockSmallAmount, " & _
                 "m.UnitSmallID From Document d, DocDetail dd, " & _
                 "DocumentType dt, StockcardSelectMaterial" & reportID & " m " & _
                 "Where d.DocumentID = dd.DocumentID AND " & _
                 "d.ShopID = dd.ShopID AND dt.DocumentTypeID = d.DocumentTypeID AND " & _
                 "dt.ShopID = d.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 AND " & _
                 " d.DocumentDate >= " & FormatDateForMySQL(dateFrom) & _
                 " AND d.DocumentDate <= " & FormatDateForMySQL(dateTo) & _
                 " AND " & _
                 " d.ProductLevelID = " & invID & _
                 " AND d.DocumentStatus = 2 AND dd.ProductID = m.MaterialID " & _
                 "Group By m.MaterialID, m.UnitSmallID "
        dbUtil.sqlExecute(strSql, objCnn)

        Dim vDT As DataTable

        ' Returns the document line's ProductDiscount as CurrentStockInDocument and its UnitID as
        ' UnitLargeIDInDocument.
        strSql = "Select m.*, c.CurrentStockSmallAmount, dd.ProductDiscount as CurrentStockInDocument, " & _
                    "dd.UnitID as UnitLargeIDInDocument, " & _
                     " dd.DocumentID, dd.ShopID, dd.ProductAmount, dd.UnitID, 0 as UpdateInDB From StockcardSelectMaterial" & reportID & " m LEFT OUTER JOIN " & _
                     "CurrentStockMaterial" & reportID & " c ON " & _
                     " m.MaterialID = c.MaterialID " & _
                     " LEFT OUTER JOIN DocDetailTemp dd  ON dd.DocumentID = " & stockCountDocID & _
                     " AND dd.ShopID = " & stockCountDocShopID & " AND m.MaterialID = dd.ProductID "

        vDT = dbUtil.List(strSql, objCnn)

        ' Drops the working table; the result is already in memory.
        strSql = "Drop Table If Exists CurrentStockMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        Return vDT
    End Function

End Class
