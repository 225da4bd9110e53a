-- The tables and columns that ReportModule and the POSMySQL and CostingClass classes use.
-- Run on a server with lower_case_table_names=1 (db/start.sh starts it so).

CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL,
  TableID int NOT NULL DEFAULT 0, TransactionStatusID int NOT NULL DEFAULT 1, DocType int NOT NULL DEFAULT 8,
  ReceiptYear int NOT NULL DEFAULT 0, ReceiptMonth int NOT NULL DEFAULT 0, ReceiptID int NOT NULL DEFAULT 0,
  SaleDate date, CloseComputerID int, OpenStaffID int, PaidStaffID int, OpenTime datetime, PaidTime datetime,
  PRIMARY KEY (TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS OrderTransactionFront (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL,
  SaleDate date, PRIMARY KEY (TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS OrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0, OtherFoodName varchar(100), Amount decimal(18,4) NOT NULL DEFAULT 0,
  ProductSetType int NOT NULL DEFAULT 0, SubmitOrderDateTime datetime, OrderStaffID int,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));

CREATE TABLE IF NOT EXISTS OrderDiscountDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));

CREATE TABLE IF NOT EXISTS OrderBookRecord (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL,
  OrderBookNo varchar(20), OrderNumber int NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS TableNo (TableID int NOT NULL PRIMARY KEY, TableName varchar(100));

CREATE TABLE IF NOT EXISTS DocumentType (DocumentTypeID int NOT NULL, ShopID int NOT NULL, ComputerID int NOT NULL DEFAULT 0,
  LangID int NOT NULL DEFAULT 1, DocumentTypeName varchar(200), DocumentTypeHeader varchar(20), MovementInStock int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentTypeID, ShopID, ComputerID, LangID));

CREATE TABLE IF NOT EXISTS Staffs (StaffID int NOT NULL PRIMARY KEY, StaffCode varchar(20), StaffFirstName varchar(50), StaffLastName varchar(50));

CREATE TABLE IF NOT EXISTS Products (ProductID int NOT NULL PRIMARY KEY, ProductName varchar(100));

CREATE TABLE IF NOT EXISTS Property (PropertyID int NOT NULL PRIMARY KEY, ImportDataToCopyTable int NOT NULL DEFAULT 0,
  FrontSystemType int NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS FrontFunctionDescription (FrontFunctionID int NOT NULL PRIMARY KEY, FrontFunctionCode varchar(10),
  Description varchar(200), Description_TH varchar(200), DisplayInReport int NOT NULL DEFAULT 1);

CREATE TABLE IF NOT EXISTS HistoryOfMoveTable (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL,
  ToTransactionID int NOT NULL, ToComputerID int NOT NULL, ToTableID int NOT NULL, MoveStaffID int NOT NULL,
  MoveDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text);

CREATE TABLE IF NOT EXISTS HistoryOfMoveOrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL,
  ProductID int NOT NULL, OtherProductName varchar(100), OrderAmount decimal(18,4), ToTransactionID int NOT NULL,
  ToComputerID int NOT NULL, ToTableID int NOT NULL, MoveAmount decimal(18,4), MoveStaffID int NOT NULL,
  MoveDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text);

CREATE TABLE IF NOT EXISTS HistoryOfChangeDetailSubmitOrder (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL,
  ProductID int NOT NULL, ProductName varchar(100), OrderAmount decimal(18,4) NOT NULL DEFAULT 0, StaffID int NOT NULL,
  ChangeDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text);

CREATE TABLE IF NOT EXISTS StaffWorkingSession (ProductLevelID int NOT NULL, StaffID int NOT NULL, SessionDate date NOT NULL,
  StartTime datetime NOT NULL, EndTime datetime);

CREATE TABLE IF NOT EXISTS Document (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL,
  DocumentDate datetime, DocumentMonth smallint, DocumentYear smallint, DocumentNumber int, DocumentStatus int NOT NULL DEFAULT 1,
  ProductLevelID int, ToInvID int, Remark varchar(255), VendorID int, VendorGroupID int, VendorShopID int,
  ApproveBy int, InputBy int, DocumentIDRef int, DocIDRefShopID int, PRIMARY KEY (DocumentID, ShopID));

CREATE TABLE IF NOT EXISTS DocDetail (DocumentID int NOT NULL, ShopID int NOT NULL, ProductID int NOT NULL, ProductUnit int,
  UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0, ProductNetPrice decimal(18,4) NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS DocumentTypeGroupValue (DocumentTypeGroupID int NOT NULL, DocumentTypeID int NOT NULL);

CREATE TABLE IF NOT EXISTS Materials (MaterialID int NOT NULL PRIMARY KEY, MaterialDeptID int);

CREATE TABLE IF NOT EXISTS MaterialDept (MaterialDeptID int NOT NULL PRIMARY KEY, MaterialGroupID int);

CREATE TABLE IF NOT EXISTS MaterialGroup (MaterialGroupID int NOT NULL PRIMARY KEY, MaterialGroupName varchar(200));

CREATE TABLE IF NOT EXISTS UnitSmall (UnitSmallID int NOT NULL PRIMARY KEY, UnitSmallName varchar(50));

CREATE TABLE IF NOT EXISTS Vendors (VendorID int NOT NULL, VendorGroupID int NOT NULL, ShopID int NOT NULL, VendorName varchar(200),
  PRIMARY KEY (VendorID, VendorGroupID, ShopID));

CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID int NOT NULL PRIMARY KEY, ProductLevelCode varchar(20),
  ProductLevelName varchar(200), ProductLevelOrder int NOT NULL DEFAULT 0);

INSERT IGNORE INTO Property (PropertyID, ImportDataToCopyTable, FrontSystemType) VALUES (1, 0, 0);
