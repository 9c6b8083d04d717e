-- Tables that Report reads, with the columns its SQL names.
-- The server must run with lower_case_table_names=1: Report spells table names in mixed case.

DROP TABLE IF EXISTS OrderTransaction;
CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int NOT NULL,
  ReceiptID int NOT NULL DEFAULT 0,
  SaleDate datetime NOT NULL,
  TransactionStatusID int NOT NULL DEFAULT 2,
  NoCustomer int NOT NULL DEFAULT 1,
  ServiceCharge decimal(18,4) NOT NULL DEFAULT 0,
  ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0,
  OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

DROP TABLE IF EXISTS OrderDetail;
CREATE TABLE OrderDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int NOT NULL,
  ProductID int NOT NULL,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  VATType tinyint NOT NULL DEFAULT 1,
  ProductSetType int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 1,
  HasServiceCharge tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

DROP TABLE IF EXISTS OrderDiscountDetail;
CREATE TABLE OrderDiscountDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  OrderDetailID int NOT NULL,
  TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalPrice decimal(18,4) NOT NULL DEFAULT 0,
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

DROP TABLE IF EXISTS Products;
CREATE TABLE Products (
  ProductID int NOT NULL PRIMARY KEY,
  ProductDeptID int NOT NULL
);

DROP TABLE IF EXISTS ProductDept;
CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY,
  ProductGroupID int NOT NULL,
  ProductDeptCode varchar(50) NOT NULL,
  ProductDeptName varchar(100) NOT NULL
);

DROP TABLE IF EXISTS ProductGroup;
CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY,
  ProductLevelID int NOT NULL
);

-- One row a shop: Report joins ProductLevelID to OrderTransaction.ShopID.
DROP TABLE IF EXISTS ProductLevel;
CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL PRIMARY KEY,
  ProductLevelCode varchar(50) NOT NULL,
  ProductLevelName varchar(100) NOT NULL,
  ProductLevelOrder int NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS ProductNewGroup;
CREATE TABLE ProductNewGroup (
  ProductNewGroupID int NOT NULL PRIMARY KEY,
  ProductNewGroupCode varchar(50) NOT NULL,
  ProductNewGroupType int NOT NULL
);

DROP TABLE IF EXISTS ProductNewGroupMapping;
CREATE TABLE ProductNewGroupMapping (
  ProductNewGroupID int NOT NULL,
  ProductDeptCode varchar(50) NOT NULL,
  PRIMARY KEY (ProductNewGroupID, ProductDeptCode)
);

-- The program's properties, read by CPreferences.PropertyInfo.
DROP TABLE IF EXISTS ProgramProperty;
CREATE TABLE ProgramProperty (
  PropertyID int NOT NULL PRIMARY KEY,
  ImportDataToCopyTable tinyint NOT NULL DEFAULT 0
);
INSERT INTO ProgramProperty (PropertyID, ImportDataToCopyTable) VALUES (1, 0);
