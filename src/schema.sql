-- The tables and columns of the POS database that ReportClass and CPreferences read.
CREATE TABLE IF NOT EXISTS Property (PropertyID int PRIMARY KEY, ImportDataToCopyTable tinyint NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID int PRIMARY KEY, ProductLevelCode varchar(50), ProductLevelName varchar(100), ProductLevelOrder int);
CREATE TABLE IF NOT EXISTS ProductDept (ProductDeptID int PRIMARY KEY, ProductDeptCode varchar(50));
CREATE TABLE IF NOT EXISTS Products (ProductID int PRIMARY KEY, ProductDeptID int, ProductCode varchar(50), ProductName varchar(100));
CREATE TABLE IF NOT EXISTS ProductNewGroup (ProductNewGroupID int PRIMARY KEY, ProductNewGroupType int, ProductNewGroupCode varchar(50), ProductNewGroupName varchar(100), ProductNewGroupOrdering int);
CREATE TABLE IF NOT EXISTS ProductNewGroupMapping (ProductNewGroupID int, ProductDeptCode varchar(50), PRIMARY KEY (ProductNewGroupID, ProductDeptCode));
CREATE TABLE IF NOT EXISTS PayType (TypeID int PRIMARY KEY, PayType varchar(100), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint);
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID int, ComputerID int, ShopID int, SaleDate date, ReceiptID int, TransactionStatusID int, NoCustomer int,
  ServiceCharge decimal(18,4) DEFAULT 0, ServiceChargeVAT decimal(18,4) DEFAULT 0, TransactionVAT decimal(18,4) DEFAULT 0, TransactionExcludeVAT decimal(18,4) DEFAULT 0,
  OtherAmountDiscount decimal(18,4) DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE IF NOT EXISTS OrderDetail (OrderDetailID int, TransactionID int, ComputerID int, ProductID int, ProductSetType int DEFAULT 0, OrderStatusID int,
  VATType tinyint, HasServiceCharge tinyint DEFAULT 0, Amount decimal(18,4), PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE IF NOT EXISTS OrderDiscountDetail (OrderDetailID int, TransactionID int, ComputerID int, TotalRetailPrice decimal(18,4), TotalPrice decimal(18,4),
  SalePrice decimal(18,4), PricePromotionDiscount decimal(18,4) DEFAULT 0, MemberDiscount decimal(18,4) DEFAULT 0, StaffDiscount decimal(18,4) DEFAULT 0,
  CouponDiscount decimal(18,4) DEFAULT 0, VoucherDiscount decimal(18,4) DEFAULT 0, OtherPercentDiscount decimal(18,4) DEFAULT 0,
  EachProductOtherDiscount decimal(18,4) DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE IF NOT EXISTS PayDetail (PayDetailID int, TransactionID int, ComputerID int, PayTypeID int, Amount decimal(18,4), PrepaidDiscountPercent decimal(18,4) DEFAULT 0,
  PaymentVAT decimal(18,4) DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, PayDetailID));
CREATE TABLE IF NOT EXISTS PayByCreditMoney (PayID int PRIMARY KEY, ShopID int, PayDate date, PayTypeID int, CreditMoneyStatusID int, PayAmount decimal(18,4),
  PaymentVAT decimal(18,4) DEFAULT 0);
-- Preference 1, read by both functions of ReportClass: 1 in ImportDataToCopyTable makes them read the shop's copy tables (OrderTransaction0001, ...).
INSERT IGNORE INTO Property (PropertyID, ImportDataToCopyTable) VALUES (1, 0);
