-- Permanent tables that the stock-card reports read and write (MariaDB / MySQL, utf8mb4 database).
-- Work tables are created by the code itself. Flags are plain TINYINT: TINYINT(1) would come back
-- as Boolean.
CREATE TABLE MaterialGroup (MaterialGroupID INT NOT NULL PRIMARY KEY, MaterialGroupCode VARCHAR(50) NOT NULL DEFAULT '',
  MaterialGroupName VARCHAR(200) NOT NULL DEFAULT '', Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE MaterialDept (MaterialDeptID INT NOT NULL PRIMARY KEY, MaterialGroupID INT NOT NULL DEFAULT 0,
  MaterialDeptCode VARCHAR(50) NOT NULL DEFAULT '', MaterialDeptName VARCHAR(200) NOT NULL DEFAULT '', Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE Materials (MaterialID INT NOT NULL PRIMARY KEY, MaterialDeptID INT NOT NULL DEFAULT 0, MaterialCode VARCHAR(50) NOT NULL DEFAULT '',
  MaterialName VARCHAR(200) NOT NULL DEFAULT '', UnitSmallID INT NOT NULL DEFAULT 0, MinimumStock DECIMAL(18,4) NOT NULL DEFAULT 0,
  Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE Report_Material_Grouping (GroupingID INT NOT NULL DEFAULT 0, SubGroupingID INT NOT NULL DEFAULT 0,
  MaterialDeptCode VARCHAR(50) NOT NULL DEFAULT '', GroupingName VARCHAR(100) NOT NULL DEFAULT '', Ordering INT NOT NULL DEFAULT 0);
CREATE TABLE DailyStockMaterial (ProductLevelID INT NOT NULL, MaterialID INT NOT NULL, PRIMARY KEY (ProductLevelID, MaterialID));
CREATE TABLE WeeklyStockMaterial (ProductLevelID INT NOT NULL, MaterialID INT NOT NULL, PRIMARY KEY (ProductLevelID, MaterialID));
CREATE TABLE MonthlyStockMaterial (ProductLevelID INT NOT NULL, MaterialID INT NOT NULL, PRIMARY KEY (ProductLevelID, MaterialID));
CREATE TABLE StockCountMaterial (StockCountTypeID INT NOT NULL, ProductLevelID INT NOT NULL, MaterialID INT NOT NULL,
  PRIMARY KEY (StockCountTypeID, ProductLevelID, MaterialID));
CREATE TABLE UnitSmall (UnitSmallID INT NOT NULL PRIMARY KEY, UnitSmallName VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE UnitLarge (UnitLargeID INT NOT NULL PRIMARY KEY, UnitLargeName VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE UnitRatio (UnitSmallID INT NOT NULL, UnitLargeID INT NOT NULL, UnitSmallRatio DECIMAL(18,4) NOT NULL DEFAULT 1,
  UnitLargeRatio DECIMAL(18,4) NOT NULL DEFAULT 1, Deleted TINYINT NOT NULL DEFAULT 0, KEY (UnitSmallID, UnitLargeID));
CREATE TABLE MaterialDocumentTypeUnitSetting (SettingGroupID INT NOT NULL DEFAULT 1, DocumentTypeID INT NOT NULL, MaterialID INT NOT NULL,
  UnitSmallID INT NOT NULL DEFAULT 0, SelectUnitLargeID INT NOT NULL DEFAULT 0, IsDefault TINYINT NOT NULL DEFAULT 0,
  KEY (MaterialID, SettingGroupID, DocumentTypeID));
CREATE TABLE MaterialDocumentTypeUnitSettingShop (ProductLevelID INT NOT NULL PRIMARY KEY, SettingGroupID INT NOT NULL DEFAULT 1);
CREATE TABLE DocumentType (DocumentTypeID INT NOT NULL, ShopID INT NOT NULL DEFAULT 0, LangID INT NOT NULL DEFAULT 1, ComputerID INT NOT NULL DEFAULT 0,
  DocumentTypeHeader VARCHAR(20) NOT NULL DEFAULT '', DocumentTypeName VARCHAR(100) NOT NULL DEFAULT '',
  MovementInStock TINYINT NOT NULL DEFAULT 0, Deleted TINYINT NOT NULL DEFAULT 0, PRIMARY KEY (DocumentTypeID, ShopID, LangID, ComputerID));
CREATE TABLE DocumentTypeGroup (DocumentTypeGroupID INT NOT NULL PRIMARY KEY, GroupHeader VARCHAR(100) NULL, GroupName VARCHAR(100) NULL,
  Ordering INT NOT NULL DEFAULT 0, ActualCost TINYINT NOT NULL DEFAULT 0);
CREATE TABLE DocumentTypeGroupValue (DocumentTypeID INT NOT NULL PRIMARY KEY, DocumentTypeGroupID INT NOT NULL);
CREATE TABLE DocumentTypeGroupStockEndingColumn (BeginingColumnName VARCHAR(100) NULL, LeftMovementColumnSummaryColumnName VARCHAR(100) NULL,
  AllSummaryColumnName VARCHAR(100) NULL, ActualUseColumnName VARCHAR(100) NULL,
  IsAllSummaryColumnDisplayBeforeVariance TINYINT NOT NULL DEFAULT 0);
CREATE TABLE DocumentTemplate (TemplateID INT NOT NULL, TemplateShopID INT NOT NULL, TemplateCode VARCHAR(50) NULL,
  PRIMARY KEY (TemplateID, TemplateShopID));
CREATE TABLE Document (DocumentID INT NOT NULL, ShopID INT NOT NULL, DocumentTypeID INT NOT NULL DEFAULT 0, DocumentStatus TINYINT NOT NULL DEFAULT 0,
  DocumentDate DATE NOT NULL, DocumentYear INT NOT NULL DEFAULT 0, DocumentMonth INT NOT NULL DEFAULT 0, DocumentNumber INT NOT NULL DEFAULT 0,
  ProductLevelID INT NOT NULL DEFAULT 0, FromInvID INT NOT NULL DEFAULT 0, ToInvID INT NOT NULL DEFAULT 0, FromTemplateID INT NOT NULL DEFAULT 0,
  FromTemplateShopID INT NOT NULL DEFAULT 0, ReceiveBy INT NOT NULL DEFAULT 0, ApproveDate DATETIME NULL, UpdateDate DATETIME NULL,
  Remark VARCHAR(255) NULL, PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocumentID INT NOT NULL, ShopID INT NOT NULL, ProductID INT NOT NULL, UnitSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductAmount DECIMAL(18,4) NOT NULL DEFAULT 0, ProductDiscount DECIMAL(18,4) NOT NULL DEFAULT 0, UnitID INT NOT NULL DEFAULT 0,
  KEY (DocumentID, ShopID), KEY (ProductID));
CREATE TABLE DocDetailTemp (DocumentID INT NOT NULL, ShopID INT NOT NULL, ProductID INT NOT NULL, ProductAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductDiscount DECIMAL(18,4) NOT NULL DEFAULT 0, UnitID INT NOT NULL DEFAULT 0, KEY (DocumentID, ShopID));
CREATE TABLE Property (FrontSystemType INT NOT NULL DEFAULT 1, MaterialQtyFormat VARCHAR(50) NULL, YearSetting INT NOT NULL DEFAULT 1);
CREATE TABLE ProgramPropertyValue (PropertyID INT NOT NULL, KeyID INT NOT NULL, KeyValue INT NOT NULL DEFAULT 0, PRIMARY KEY (PropertyID, KeyID));
CREATE TABLE ErrorLog (ErrorMessage TEXT NULL, ErrorTime DATETIME NULL);
CREATE TABLE ProductLevel (ProductLevelID INT NOT NULL PRIMARY KEY, ProductLevelCode VARCHAR(50) NOT NULL DEFAULT '',
  ProductLevelName VARCHAR(200) NOT NULL DEFAULT '', ListMaterialSetByMonthlyStock TINYINT NOT NULL DEFAULT 0,
  MasterShop INT NOT NULL DEFAULT 0, MasterShopLink INT NOT NULL DEFAULT 0);
CREATE TABLE ProductGroup (ProductGroupID INT NOT NULL PRIMARY KEY, ProductLevelID INT NOT NULL DEFAULT 0);
CREATE TABLE ProductDept (ProductDeptID INT NOT NULL PRIMARY KEY, ProductGroupID INT NOT NULL DEFAULT 0);
CREATE TABLE Products (ProductID INT NOT NULL PRIMARY KEY, ProductDeptID INT NOT NULL DEFAULT 0, ProductCode VARCHAR(50) NOT NULL DEFAULT '',
  ProductName VARCHAR(200) NOT NULL DEFAULT '', ProductSet INT NOT NULL DEFAULT 0);
CREATE TABLE SaleMode (SaleModeID INT NOT NULL PRIMARY KEY, Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE PComponentGroup (PGroupID INT NOT NULL, ProductID INT NOT NULL, SaleMode TINYINT NOT NULL DEFAULT 1, StartDate DATE NULL,
  EndDate DATE NULL, SetGroupNo INT NOT NULL DEFAULT 0, KEY (PGroupID), KEY (ProductID));
CREATE TABLE ProductComponent (PGroupID INT NOT NULL, ProductID INT NOT NULL, SaleMode TINYINT NOT NULL DEFAULT 1, MaterialID INT NOT NULL,
  MaterialAmount DECIMAL(18,4) NOT NULL DEFAULT 0, KEY (PGroupID), KEY (MaterialID));
CREATE TABLE OrderTransaction (TransactionID INT NOT NULL, ComputerID INT NOT NULL, TransactionStatusID TINYINT NOT NULL DEFAULT 0,
  DocType INT NOT NULL DEFAULT 0, ReceiptYear INT NOT NULL DEFAULT 0, ReceiptMonth TINYINT NOT NULL DEFAULT 0, ReceiptID INT NOT NULL DEFAULT 0,
  SaleDate DATE NULL, ShopID INT NOT NULL DEFAULT 0, CloseComputerID INT NOT NULL DEFAULT 0, StockInvID INT NOT NULL DEFAULT 0,
  UpdateDate DATETIME NULL, VoidTime DATETIME NULL, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (TransactionID INT NOT NULL, ComputerID INT NOT NULL, ProductID INT NOT NULL, Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  OrderStatusID TINYINT NOT NULL DEFAULT 0, ProductSetType INT NOT NULL DEFAULT 0, SaleMode TINYINT NOT NULL DEFAULT 1,
  KEY (TransactionID, ComputerID));
CREATE TABLE MaterialMinimumStockGroup (MinimumStockGroupID INT NOT NULL PRIMARY KEY, Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE MaterialMinimumStockGroupLinkInventory (MinimumStockGroupID INT NOT NULL, InventoryID INT NOT NULL,
  PRIMARY KEY (MinimumStockGroupID, InventoryID));
CREATE TABLE MaterialMinimumStockTable (MinimumStockGroupID INT NOT NULL, MaterialID INT NOT NULL, MinimumStock DECIMAL(18,4) NOT NULL DEFAULT 0,
  UnitSmallRatio DECIMAL(18,4) NOT NULL DEFAULT 1, PRIMARY KEY (MinimumStockGroupID, MaterialID));
CREATE TABLE GH_CompareWeeklyCount_ConfigSetting (NoOfDayForCalculateSummaryData INT NOT NULL DEFAULT 0, LastCalculateStockDateTime DATETIME NULL,
  DocumentTypeGroupForCompareWithStockCount INT NOT NULL DEFAULT 0, DocumentTypeGroupForWasteAmount VARCHAR(255) NULL);
CREATE TABLE GH_CompareWeeklyCount_DocumentForCalculateSummary (DocumentID INT NOT NULL, ShopID INT NOT NULL, ProductLevelID INT NOT NULL,
  DocumentDate DATE NOT NULL, DocumentTypeID INT NOT NULL, UpdateDateTime DATETIME NULL, KEY (DocumentID, ShopID));
CREATE TABLE GH_CompareWeeklyCount_SummaryMaterialPerDocumentType (ProductLevelID INT NOT NULL, DocumentDate DATE NOT NULL, MaterialID INT NOT NULL,
  DocumentTypeID INT NOT NULL, UnitSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0, MovementInStock TINYINT NOT NULL DEFAULT 0,
  KEY (ProductLevelID, DocumentDate));
CREATE TABLE GH_CompareWeeklyCount_WeeklyStockCount (ProductLevelID INT NOT NULL, StockCountWeekDate DATE NOT NULL, ForStockCardStartDate DATE NOT NULL,
  ForStockCardEndDate DATE NOT NULL, DocumentID INT NOT NULL, ShopID INT NOT NULL, DocumentDate DATE NOT NULL,
  KEY (ProductLevelID, StockCountWeekDate));
