-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  MasterShop int NOT NULL DEFAULT 0,
  MasterShopLink int NOT NULL DEFAULT 0,
  IsInv tinyint NOT NULL DEFAULT 0,
  ShopType int NOT NULL DEFAULT 0,
  ProductLevelOrder int NOT NULL DEFAULT 0,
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
  ProductGroupOrdering int NOT NULL DEFAULT 0,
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
  PRIMARY KEY (DocumentTypeID, LangID, ShopID, ComputerID)
) ENGINE=InnoDB;

-- Failed statements recorded by POSUtilSQL.InsertErrorDetail.
CREATE TABLE ErrorDetail (
  ErrorID int NOT NULL AUTO_INCREMENT,
  ErrorText text NULL,
  InsertDate datetime NULL,
  PRIMARY KEY (ErrorID)
) ENGINE=InnoDB;

-- Area A: catalogue, units, stock documents, components and prices (src/CCategory.vb, .2 .. .8).
CREATE TABLE CompanyProfile (
  CompanyID int NOT NULL,
  CompanyName varchar(255) NOT NULL DEFAULT '',
  CompanyAddress1 varchar(255) NOT NULL DEFAULT '',
  CompanyProvince int NOT NULL DEFAULT 0,
  CompanyVAT decimal(18,4) NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (CompanyID)
) ENGINE=InnoDB;

CREATE TABLE InventoryView (
  InventoryID int NOT NULL,
  InventoryName varchar(255) NOT NULL DEFAULT '',
  DatabaseName varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (InventoryID)
) ENGINE=InnoDB;

CREATE TABLE Property (
  ID int NOT NULL,
  MultiBranch int NOT NULL DEFAULT 0,
  YearSetting int NOT NULL DEFAULT 1,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;
INSERT INTO Property (ID) VALUES (1);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProgramTypeID, PropertyID)
) ENGINE=InnoDB;

CREATE TABLE StaffAccess (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL AUTO_INCREMENT,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptOrdering int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  ProductOrdering int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ProductTypeName varchar(255) NOT NULL DEFAULT '',
  ComponentLevel int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID)
) ENGINE=InnoDB;

CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 0,
  PrepaidPrice decimal(18,4) NOT NULL DEFAULT 0,
  FromDate date NULL,
  ToDate date NULL,
  SaleMode int NOT NULL DEFAULT 1,
  PriceRemark varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProductPriceID)
) ENGINE=InnoDB;

CREATE TABLE ProductPriceOverWrite (
  ProductPriceID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 0,
  FromDate date NULL,
  ToDate date NULL,
  SaleMode int NOT NULL DEFAULT 1,
  PRIMARY KEY (ProductPriceID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE ProductGroupOverwrite (
  ProductGroupID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductGroupID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE ProductDeptOverwrite (
  ProductDeptID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ProductGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE ProductShopOverwrite (
  ProductID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ProductDeptID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  ProductID int NOT NULL DEFAULT 0,
  StartDate date NULL,
  EndDate date NULL,
  SetGroupNo int NOT NULL DEFAULT 0,
  SetGroupName varchar(255) NULL,
  RequireAddAmountForProduct int NOT NULL DEFAULT 0,
  RequireAddMinimumAmountForProduct int NOT NULL DEFAULT 0,
  AddingFromBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProductComponent (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  DataType int NOT NULL DEFAULT 0,
  AddingFromBranch int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductComponentOverWrite (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE IDRangeType (
  IDRangeTypeID int NOT NULL,
  Description varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (IDRangeTypeID)
) ENGINE=InnoDB;

CREATE TABLE IDRange (
  ProductLevelID int NOT NULL,
  IDRangeTypeID int NOT NULL,
  MinID int NOT NULL DEFAULT 0,
  MaxID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, IDRangeTypeID)
) ENGINE=InnoDB;

CREATE TABLE MenuGroup (
  MenuGroupID int NOT NULL,
  ProductLevelID int NOT NULL DEFAULT 0,
  PRIMARY KEY (MenuGroupID)
) ENGINE=InnoDB;

CREATE TABLE MenuDept (
  MenuDeptID int NOT NULL,
  MenuGroupID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  PRIMARY KEY (MenuDeptID)
) ENGINE=InnoDB;

CREATE TABLE MenuItem (
  MenuItemID int NOT NULL AUTO_INCREMENT,
  MenuGroupID int NOT NULL DEFAULT 0,
  MenuDeptID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  PRIMARY KEY (MenuItemID)
) ENGINE=InnoDB;

CREATE TABLE MaterialLevel (
  MaterialLevelID int NOT NULL AUTO_INCREMENT,
  MaterialLevelCode varchar(50) NOT NULL DEFAULT '',
  MaterialLevelName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialLevelID)
) ENGINE=InnoDB;

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL AUTO_INCREMENT,
  MaterialGroupCode varchar(50) NOT NULL DEFAULT '',
  MaterialGroupName varchar(255) NOT NULL DEFAULT '',
  MaterialLevelID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL AUTO_INCREMENT,
  MaterialDeptCode varchar(50) NOT NULL DEFAULT '',
  MaterialDeptName varchar(255) NOT NULL DEFAULT '',
  MaterialGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialDeptID)
) ENGINE=InnoDB;

CREATE TABLE Materials (
  MaterialID int NOT NULL AUTO_INCREMENT,
  MaterialCode varchar(50) NOT NULL DEFAULT '',
  MaterialName varchar(255) NOT NULL DEFAULT '',
  MaterialDeptID int NOT NULL DEFAULT 0,
  MaterialTypeID int NOT NULL DEFAULT 0,
  UnitLargeID int NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  MaterialCost decimal(18,4) NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialType (
  MaterialTypeID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  MaterialTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialTypeID, LangID)
) ENGINE=InnoDB;

CREATE TABLE MaterialComponent (
  MaterialID int NOT NULL,
  SelMaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  PrefinishLargeAmount decimal(18,4) NOT NULL DEFAULT 0,
  PrefinishUnitLargeID int NOT NULL DEFAULT 0,
  SelMaterialLargeAmount decimal(18,4) NOT NULL DEFAULT 0,
  SelMaterialUnitLargeID int NOT NULL DEFAULT 0,
  IsAutoReduceStock int NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, SelMaterialID)
) ENGINE=InnoDB;

CREATE TABLE UnitLarge (
  UnitLargeID int NOT NULL,
  UnitLargeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitLargeID)
) ENGINE=InnoDB;

CREATE TABLE UnitSmall (
  UnitSmallID int NOT NULL,
  UnitSmallName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitSmallID)
) ENGINE=InnoDB;

CREATE TABLE UnitRatio (
  UnitID int NOT NULL AUTO_INCREMENT,
  UnitLargeID int NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitLargeRatio decimal(18,4) NOT NULL DEFAULT 1,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UnitID)
) ENGINE=InnoDB;

CREATE TABLE Document (
  DocumentID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  DocumentTypeID int NOT NULL DEFAULT 0,
  DocumentDate date NULL,
  DocumentMonth int NOT NULL DEFAULT 0,
  DocumentYear int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  VendorID int NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  DocumentStatus int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE DocDetail (
  DocDetailID int NOT NULL,
  DocumentID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductUnit int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscount decimal(18,4) NOT NULL DEFAULT 0,
  ProductTax decimal(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit decimal(18,4) NOT NULL DEFAULT 0,
  ProductTaxType int NOT NULL DEFAULT 0,
  ProductTaxIn decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  UnitName varchar(255) NOT NULL DEFAULT '',
  UnitID int NOT NULL DEFAULT 0,
  UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID)
) ENGINE=InnoDB;

CREATE TABLE DocDetailTemp (
  DocDetailID int NOT NULL,
  DocumentTypeID int NOT NULL DEFAULT 0,
  DocumentID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductUnit int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  ProductDiscount decimal(18,4) NOT NULL DEFAULT 0,
  ProductTax decimal(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit decimal(18,4) NOT NULL DEFAULT 0,
  ProductTaxType int NOT NULL DEFAULT 0,
  ProductTaxIn decimal(18,4) NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  ProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  UnitName varchar(255) NOT NULL DEFAULT '',
  UnitID int NOT NULL DEFAULT 0,
  UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID)
) ENGINE=InnoDB;

CREATE TABLE TermOfPayment (
  TermOfPaymentID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  TermHeader varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TermOfPaymentID, LangID)
) ENGINE=InnoDB;

CREATE TABLE VendorGroup (
  VendorGroupID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  VendorGroupCode varchar(50) NOT NULL DEFAULT '',
  VendorGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (VendorGroupID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE Vendors (
  VendorID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  VendorGroupID int NOT NULL DEFAULT 0,
  VendorCode varchar(50) NOT NULL DEFAULT '',
  VendorName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (VendorID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL DEFAULT 0,
  DocType int NOT NULL DEFAULT 0,
  ReceiptYear int NOT NULL DEFAULT 0,
  ReceiptMonth int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE TableNo (
  TableID int NOT NULL,
  TableName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TableID)
) ENGINE=InnoDB;

CREATE TABLE SubRoom (
  RoomID int NOT NULL,
  SubRoomNumber int NOT NULL,
  PRIMARY KEY (RoomID, SubRoomNumber)
) ENGINE=InnoDB;

CREATE TABLE DummyDate (
  DummyDate date NULL
) ENGINE=InnoDB;
