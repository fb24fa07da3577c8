-- The tables and columns that StReports and POSMySQL read.
-- The server runs with lower_case_table_names=1: the reports name some tables in several cases.

CREATE TABLE Preferences (
  OptionID int NOT NULL PRIMARY KEY,
  ImportDataToCopyTable tinyint NOT NULL DEFAULT 0,
  EnableNotInRevenue tinyint NOT NULL DEFAULT 0
);

INSERT INTO Preferences (OptionID, ImportDataToCopyTable, EnableNotInRevenue) VALUES (1, 0, 0);

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL PRIMARY KEY,
  ProductLevelName varchar(100)
);

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY,
  ProductGroupCode varchar(100),
  ProductGroupName varchar(200)
);

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY,
  ProductGroupID int,
  ProductDeptCode varchar(100),
  ProductDeptName varchar(200)
);

CREATE TABLE Products (
  ProductID int NOT NULL PRIMARY KEY,
  ProductDeptID int,
  ProductCode varchar(100),
  ProductName varchar(200),
  ProductName1 varchar(200),
  TakeAway int NOT NULL DEFAULT 0
);

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  DocType int NOT NULL DEFAULT 8,
  TransactionStatusID int NOT NULL DEFAULT 2,
  ReceiptID int NOT NULL DEFAULT 0,
  ReceiptYear int,
  ReceiptMonth int,
  SaleDate date,
  OpenTime datetime,
  NoCustomer int NOT NULL DEFAULT 1,
  MemberDiscountID int NOT NULL DEFAULT 0,
  TransactionVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0,
  OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT 0,
  ServiceCharge decimal(18,4) NOT NULL DEFAULT 0,
  ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int,
  OtherFoodName varchar(200),
  OtherProductGroupID int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 1,
  VATType tinyint NOT NULL DEFAULT 1,
  OrderStatusID int NOT NULL DEFAULT 1,
  ProductSetType int NOT NULL DEFAULT 0,
  HasServiceCharge tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE OrderDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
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
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE PayType (
  TypeID int NOT NULL PRIMARY KEY,
  PayType varchar(100),
  IsSale tinyint NOT NULL DEFAULT 1,
  IsVAT tinyint NOT NULL DEFAULT 1,
  IsOtherReceipt tinyint NOT NULL DEFAULT 0
);

CREATE TABLE PayDetail (
  PayDetailID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PayTypeID int NOT NULL,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  PrepaidDiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  PaymentVAT decimal(18,4) NOT NULL DEFAULT 0
);

CREATE TABLE PayByCreditMoney (
  PayByCreditMoneyID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ShopID int NOT NULL DEFAULT 0,
  PayDate date,
  PayTypeID int NOT NULL,
  PayAmount decimal(18,4) NOT NULL DEFAULT 0,
  PaymentVAT decimal(18,4) NOT NULL DEFAULT 0,
  CreditMoneyStatusID int NOT NULL DEFAULT 2
);
