-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  IsInv tinyint NOT NULL DEFAULT 0,
  CalculateCostType int NOT NULL DEFAULT 0,
  ProductLevelOrder int NOT NULL DEFAULT 0,
  MasterShop int NOT NULL DEFAULT 0,
  DatabaseName varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL AUTO_INCREMENT,
  ProductGroupCode varchar(50) NOT NULL DEFAULT '',
  ProductGroupName varchar(255) NOT NULL DEFAULT '',
  ProductLevelID int NOT NULL DEFAULT 0,
  IsComment tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductGroupID)
) ENGINE=InnoDB;

CREATE TABLE SaleMode (
  SaleModeID int NOT NULL,
  SaleModeName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (SaleModeID)
) ENGINE=InnoDB;

CREATE TABLE PayTypeGroup (
  PayTypeGroupID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  PayTypeGroupName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (PayTypeGroupID, LangID)
) ENGINE=InnoDB;

CREATE TABLE PayType (
  TypeID int NOT NULL,
  PayType varchar(255) NOT NULL DEFAULT '',
  PayTypeGroupID int NOT NULL DEFAULT 0,
  DisplayName varchar(255) NOT NULL DEFAULT '',
  PrepaidDiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  IsVAT tinyint NOT NULL DEFAULT 0,
  IsRequire tinyint NOT NULL DEFAULT 0,
  IsSale tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PayTypeCode varchar(50) NOT NULL DEFAULT '',
  IsOtherReceipt tinyint NOT NULL DEFAULT 0,
  IsPrintOtherReceipt tinyint NOT NULL DEFAULT 0,
  PayTypeOrdering int NOT NULL DEFAULT 0,
  IsOpenDrawer tinyint NOT NULL DEFAULT 0,
  ConvertPayTypeTo int NOT NULL DEFAULT 0,
  IsDisplayNameByOriginalPayType tinyint NOT NULL DEFAULT 0,
  DefaultPayPrice decimal(18,4) NOT NULL DEFAULT 0,
  IsFixPrice tinyint NOT NULL DEFAULT 0,
  MinimumCanPayPrice decimal(18,4) NOT NULL DEFAULT 0,
  MaximumCanPayPrice decimal(18,4) NOT NULL DEFAULT 0,
  PrintSignatureInReceipt tinyint NOT NULL DEFAULT 0,
  NoPrintReceiptCopy int NOT NULL DEFAULT 0,
  PayTypeProperty varchar(255) NOT NULL DEFAULT '',
  NotCheckSamePaymentDetail tinyint NOT NULL DEFAULT 0,
  DefaultCreditCardType int NOT NULL DEFAULT 0,
  DefaultBankName int NOT NULL DEFAULT 0,
  PRIMARY KEY (TypeID)
) ENGINE=InnoDB;

CREATE TABLE PaymentTypeMaterialDocument (
  PayTypeID int NOT NULL,
  SaleDocumentTypeID int NOT NULL DEFAULT 0,
  VoidDocumentTypeID int NOT NULL DEFAULT 0,
  PRIMARY KEY (PayTypeID)
) ENGINE=InnoDB;

CREATE TABLE DocumentType (
  DocumentTypeID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  ShopID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  DocumentTypeName varchar(255) NOT NULL DEFAULT '',
  DocumentTypeHeader varchar(50) NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  ShowOnSearch tinyint NOT NULL DEFAULT 0,
  MovementInStock int NOT NULL DEFAULT 0,
  IsAddReduceDoc tinyint NOT NULL DEFAULT 0,
  CalculateInProfitLoss tinyint NOT NULL DEFAULT 0,
  CalculateNetUse tinyint NOT NULL DEFAULT 0,
  CalculateStandardProfitLoss tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentTypeID, LangID, ShopID, ComputerID)
) ENGINE=InnoDB;

-- Failed statements recorded by POSUtilSQL.InsertErrorDetail.
CREATE TABLE ErrorDetail (
  ErrorID int NOT NULL AUTO_INCREMENT,
  ErrorText text NULL,
  InsertDate datetime NULL,
  PRIMARY KEY (ErrorID)
) ENGINE=InnoDB;

-- Area B: stock documents, costing, exports, product links and inventory access
CREATE TABLE Property (
  ID int NOT NULL,
  SystemEditionID int NOT NULL DEFAULT 0,
  MultiBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;
INSERT INTO Property (ID) VALUES (1);

CREATE TABLE Document (
  DocumentID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  DocumentTypeID int NOT NULL DEFAULT 0,
  DocumentYear int NOT NULL DEFAULT 0,
  DocumentMonth int NOT NULL DEFAULT 0,
  DocumentNumber int NOT NULL DEFAULT 0,
  DocumentDate date NULL,
  DocumentHeader varchar(50) NULL,
  VendorID int NOT NULL DEFAULT 0,
  VendorShopID int NOT NULL DEFAULT 0,
  VendorGroupID int NOT NULL DEFAULT 0,
  FromInvID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  IsSmallUnit tinyint NOT NULL DEFAULT 0,
  DocumentStatus int NOT NULL DEFAULT 0,
  InputBy int NOT NULL DEFAULT 0,
  UpdateBy int NOT NULL DEFAULT 0,
  ApproveBy int NOT NULL DEFAULT 0,
  VoidBy int NOT NULL DEFAULT 0,
  ReceiveBy int NOT NULL DEFAULT 0,
  InvoiceRef varchar(100) NULL,
  DocumentIDRef int NOT NULL DEFAULT 0,
  DocIDRefShopID int NOT NULL DEFAULT 0,
  Remark text NULL,
  DueDate date NULL,
  TermOfPayment int NULL,
  CreditDay int NULL,
  FromTemplateID int NOT NULL DEFAULT 0,
  FromTemplateShopID int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  PRIMARY KEY (DocumentID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE DocDetail (
  DocDetailID int NOT NULL,
  DocumentID int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductUnit int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscount decimal(18,4) NOT NULL DEFAULT 0,
  ProductTax decimal(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit decimal(18,4) NOT NULL DEFAULT 0,
  ProductTaxType int NOT NULL DEFAULT 0,
  ProductTaxIn decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitName varchar(100) NOT NULL DEFAULT '',
  UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitID int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE DocDetailTemp (
  DocDetailID int NOT NULL,
  DocumentTypeID int NOT NULL DEFAULT 0,
  DocumentID int NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductUnit int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscount decimal(18,4) NOT NULL DEFAULT 0,
  ProductTax decimal(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit decimal(18,4) NOT NULL DEFAULT 0,
  ProductTaxType int NOT NULL DEFAULT 0,
  ProductTaxIn decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitName varchar(100) NOT NULL DEFAULT '',
  UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitID int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID)
) ENGINE=InnoDB;

CREATE TABLE DocTypeRI (
  DocTypeID int NOT NULL,
  DocTypeName varchar(255) NOT NULL DEFAULT '',
  Type int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (DocTypeID)
) ENGINE=InnoDB;

CREATE TABLE DocumentStatus (
  DocumentStatusID int NOT NULL,
  Description varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (DocumentStatusID)
) ENGINE=InnoDB;

CREATE TABLE DocumentTemplate (
  TemplateID int NOT NULL,
  TemplateShopID int NOT NULL DEFAULT 0,
  TemplateCode varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (TemplateID, TemplateShopID)
) ENGINE=InnoDB;

CREATE TABLE DocumentTypeGroup (
  DocumentTypeGroupID int NOT NULL,
  DocumentTypeGroupName varchar(255) NOT NULL DEFAULT '',
  Ordering int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentTypeGroupID)
) ENGINE=InnoDB;

CREATE TABLE DocumentTypeGroupValue (
  DocumentTypeGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  PRIMARY KEY (DocumentTypeGroupID, DocumentTypeID)
) ENGINE=InnoDB;

CREATE TABLE Language (
  LangID int NOT NULL,
  LangName varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (LangID)
) ENGINE=InnoDB;

CREATE TABLE TermOfPayment (
  TermOfPaymentID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  Description varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TermOfPaymentID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Provinces (
  ProvinceID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  ProvinceName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProvinceID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Vendors (
  VendorID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  VendorGroupID int NOT NULL DEFAULT 0,
  VendorCode varchar(50) NOT NULL DEFAULT '',
  VendorName varchar(255) NOT NULL DEFAULT '',
  VendorFirstName varchar(255) NOT NULL DEFAULT '',
  VendorLastName varchar(255) NOT NULL DEFAULT '',
  VendorAddress1 varchar(255) NOT NULL DEFAULT '',
  VendorAddress2 varchar(255) NOT NULL DEFAULT '',
  VendorProvince int NOT NULL DEFAULT 0,
  PRIMARY KEY (VendorID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE StaffRole (
  StaffRoleID int NOT NULL,
  StaffRoleName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID)
) ENGINE=InnoDB;

CREATE TABLE Staffs (
  StaffID int NOT NULL,
  StaffRoleID int NOT NULL DEFAULT 0,
  StaffFirstName varchar(255) NOT NULL DEFAULT '',
  StaffLastName varchar(255) NOT NULL DEFAULT '',
  Activated tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffID)
) ENGINE=InnoDB;

CREATE TABLE UnitSmall (
  UnitSmallID int NOT NULL,
  UnitSmallName varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitSmallID)
) ENGINE=InnoDB;

CREATE TABLE UnitLarge (
  UnitLargeID int NOT NULL,
  UnitLargeName varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitLargeID)
) ENGINE=InnoDB;

CREATE TABLE UnitRatio (
  UnitLargeID int NOT NULL,
  UnitSmallID int NOT NULL,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  UnitLargeRatio decimal(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (UnitLargeID, UnitSmallID)
) ENGINE=InnoDB;

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL,
  MaterialGroupName varchar(255) NOT NULL DEFAULT '',
  MaterialGroupType int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL,
  MaterialGroupID int NOT NULL DEFAULT 0,
  MaterialDeptName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialDeptID)
) ENGINE=InnoDB;

CREATE TABLE MaterialType (
  MaterialTypeID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  MaterialTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialTypeID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Materials (
  MaterialID int NOT NULL,
  MaterialDeptID int NOT NULL DEFAULT 0,
  MaterialTypeID int NOT NULL DEFAULT 0,
  MaterialCode varchar(50) NOT NULL DEFAULT '',
  MaterialName varchar(255) NOT NULL DEFAULT '',
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitLargeID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialPrice (
  MaterialID int NOT NULL,
  MaterialPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialCostTable (
  MaterialID int NOT NULL,
  SelectUnitLargeID int NOT NULL DEFAULT 0,
  MaterialPrice decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialComponent (
  MaterialID int NOT NULL,
  SelMaterialID int NOT NULL,
  PRIMARY KEY (MaterialID, SelMaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductSet int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL AUTO_INCREMENT,
  ProductID int NOT NULL DEFAULT 0,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductPriceID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ProductTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProductTypeID)
) ENGINE=InnoDB;

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  EndDate datetime NULL,
  PRIMARY KEY (PGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductComponent (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 0,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE CommissionProducts (
  CommissionID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (CommissionID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE PromotionBonusProduct (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (PriceGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE PromotionDiscount (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (PriceGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE PromotionProducts (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (PriceGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE RewardProducts (
  RewardPointID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (RewardPointID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE SpaProductStaff (
  ProductID int NOT NULL,
  StaffID int NOT NULL,
  PRIMARY KEY (ProductID, StaffID)
) ENGINE=InnoDB;

CREATE TABLE SpaProductRoom (
  ProductID int NOT NULL,
  RoomID int NOT NULL,
  PRIMARY KEY (ProductID, RoomID)
) ENGINE=InnoDB;

CREATE TABLE TableZone (
  ZoneID int NOT NULL,
  ZoneName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ZoneID)
) ENGINE=InnoDB;

CREATE TABLE TableNo (
  TableID int NOT NULL,
  ZoneID int NOT NULL DEFAULT 0,
  TableName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TableID)
) ENGINE=InnoDB;

CREATE TABLE FavoriteProducts (
  ProductID int NOT NULL,
  ProductLevelID int NOT NULL,
  ButtonOrder int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE ProductNotOrderTogether (
  ProductID int NOT NULL,
  NotTogetherProductID int NOT NULL,
  PRIMARY KEY (ProductID, NotTogetherProductID)
) ENGINE=InnoDB;

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  SaleDate date NULL,
  PRIMARY KEY (TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 1,
  OtherFoodName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderBookRecord (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  BookName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE PayByCreditMoney (
  PayID int NOT NULL AUTO_INCREMENT,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  PaidStaffID int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  PRIMARY KEY (PayID)
) ENGINE=InnoDB;

CREATE TABLE PayDetail (
  PayDetailID int NOT NULL AUTO_INCREMENT,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  PayTypeID int NOT NULL DEFAULT 0,
  PayAmount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PayDetailID)
) ENGINE=InnoDB;

CREATE TABLE PackageDetail (
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  OrderDetailID int NOT NULL DEFAULT 0,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  ExpireDate date NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE PackageHistory (
  PackageHistoryID int NOT NULL AUTO_INCREMENT,
  PackageID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  PackageStatus int NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageHistoryID)
) ENGINE=InnoDB;

CREATE TABLE StaffAccess (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE StaffRoleAccessInventory (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE StaffRoleViewInventory (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  ViewType int NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID, ProductLevelID, ViewType)
) ENGINE=InnoDB;

CREATE TABLE InventoryView (
  ViewFromProductLevelID int NOT NULL,
  InventoryID int NOT NULL,
  InventoryName varchar(255) NOT NULL DEFAULT '',
  DatabaseName varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (ViewFromProductLevelID, InventoryID)
) ENGINE=InnoDB;

CREATE TABLE InventoryViewForStaffRoleView (
  ViewType int NOT NULL DEFAULT 0,
  ViewFromProductLevelID int NOT NULL,
  InventoryID int NOT NULL,
  InventoryName varchar(255) NOT NULL DEFAULT '',
  DatabaseName varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (ViewType, ViewFromProductLevelID, InventoryID)
) ENGINE=InnoDB;
