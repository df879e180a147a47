-- The POS tables that the export reads, with just the columns that its SQL names.
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID int NOT NULL PRIMARY KEY,
  ProductLevelCode varchar(50) NOT NULL,
  DisplayReceiptVATableType int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY,
  ProductGroupCode varchar(50) NOT NULL,
  ProductGroupName varchar(200) NOT NULL,
  ProductGroupOrdering int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY,
  ProductGroupID int NOT NULL
);
CREATE TABLE IF NOT EXISTS Products (
  ProductID int NOT NULL PRIMARY KEY,
  ProductDeptID int NOT NULL
);
CREATE TABLE IF NOT EXISTS OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int NOT NULL,
  SaleDate date NOT NULL,
  TransactionStatusID int NOT NULL,
  ReceiptID int NOT NULL,
  NoCustomer int NOT NULL DEFAULT 0,
  VATPercent decimal(18,4) NOT NULL DEFAULT 0,
  TransactionVATable decimal(18,4) NOT NULL DEFAULT 0,
  TransactionVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0,
  ServiceCharge decimal(18,4) NOT NULL DEFAULT 0,
  ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);
CREATE TABLE IF NOT EXISTS OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int NOT NULL,
  ProductSetType int NOT NULL DEFAULT 0,
  VATType int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);
CREATE TABLE IF NOT EXISTS OrderDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  TotalPrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  MemberDiscount decimal(18,4) NOT NULL DEFAULT 0,
  StaffDiscount decimal(18,4) NOT NULL DEFAULT 0,
  CouponDiscount decimal(18,4) NOT NULL DEFAULT 0,
  VoucherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  OtherPercentDiscount decimal(18,4) NOT NULL DEFAULT 0,
  EachProductOtherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PricePromotionDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);
CREATE TABLE IF NOT EXISTS MelvilorDailySaleConfig (
  SQLServerIPAddress varchar(100) NOT NULL DEFAULT '',
  SQLServerDatabaseName varchar(100) NOT NULL DEFAULT ''
);
