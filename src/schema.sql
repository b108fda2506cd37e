-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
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

-- Area E2: staff, roles, texts and printers

CREATE TABLE Property (
  ID int NOT NULL,
  HeadOrBranch tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

CREATE TABLE StaffRole (
  StaffRoleID int NOT NULL,
  StaffRoleName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID)
) ENGINE=InnoDB;

CREATE TABLE StaffPermission (
  StaffRoleID int NOT NULL,
  PermissionItemID int NOT NULL,
  PRIMARY KEY (StaffRoleID, PermissionItemID)
) ENGINE=InnoDB;

CREATE TABLE StaffRoleAccessUser (
  StaffRoleID int NOT NULL,
  StaffRoleIDAccess int NOT NULL,
  PRIMARY KEY (StaffRoleID, StaffRoleIDAccess)
) ENGINE=InnoDB;

-- The INSERT ... SELECT that fills it has no column list: keep this column order.
CREATE TABLE StaffRoleAccessVendor (
  StaffRoleID int NOT NULL,
  VendorID int NOT NULL,
  VendorGroupID int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE StaffRoleProp (
  StaffRoleID int NOT NULL,
  StaffShopID int NOT NULL,
  PRIMARY KEY (StaffRoleID, StaffShopID)
) ENGINE=InnoDB;

CREATE TABLE Staffs (
  StaffID int NOT NULL AUTO_INCREMENT,
  StaffCode varchar(50) NOT NULL DEFAULT '',
  StaffPassword varchar(255) NOT NULL DEFAULT '',
  StaffPasswordPocket varbinary(255) NULL,
  StaffFirstName varchar(255) NOT NULL DEFAULT '',
  StaffLastName varchar(255) NOT NULL DEFAULT '',
  StaffRoleID int NOT NULL DEFAULT 0,
  Activated tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (StaffID)
) ENGINE=InnoDB;

CREATE TABLE StaffShopData (
  StaffID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE Vendors (
  VendorID int NOT NULL,
  VendorGroupID int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  VendorName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (VendorID, VendorGroupID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE PermissionGroup (
  PermissionGroupID int NOT NULL,
  PermissionGroupOrder int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PermissionGroupID)
) ENGINE=InnoDB;

CREATE TABLE PermissionGroupName (
  PermissionGroupID int NOT NULL,
  LangID int NOT NULL,
  PermissionGroupName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (PermissionGroupID, LangID)
) ENGINE=InnoDB;

CREATE TABLE PermissionItem (
  PermissionItemID int NOT NULL,
  PermissionGroupID int NOT NULL DEFAULT 0,
  PermissionItemIDParent int NOT NULL DEFAULT 0,
  PermissionItemParam varchar(255) NOT NULL DEFAULT '',
  PermissionItemOrder int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PermissionItemID)
) ENGINE=InnoDB;

CREATE TABLE PermissionItemName (
  PermissionItemID int NOT NULL,
  LangID int NOT NULL,
  PermissionItemName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (PermissionItemID, LangID)
) ENGINE=InnoDB;

-- LangID and TextParamOrder are named unqualified: each stands in one of these three tables only.
CREATE TABLE TextParamCategory (
  TextParamCatID int NOT NULL,
  TextParamCatName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TextParamCatID)
) ENGINE=InnoDB;

CREATE TABLE TextParam (
  TextParamID int NOT NULL,
  TextParamCatID int NOT NULL,
  TextParamName varchar(255) NOT NULL DEFAULT '',
  TextParamOrder int NOT NULL DEFAULT 0,
  PRIMARY KEY (TextParamID)
) ENGINE=InnoDB;

CREATE TABLE TextParamValue (
  TextParamID int NOT NULL,
  LangID int NOT NULL,
  TextParamValue text NULL,
  PRIMARY KEY (TextParamID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Provinces (
  ProvinceID int NOT NULL,
  LangID int NOT NULL,
  ProvinceName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProvinceID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Printers (
  PrinterID int NOT NULL,
  PrinterName varchar(255) NOT NULL DEFAULT '',
  PrinterDeviceName varchar(255) NOT NULL DEFAULT '',
  PrinterTypeID int NOT NULL DEFAULT 0,
  IsOPOSPrinter tinyint NOT NULL DEFAULT 0,
  PrinterProperty varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PrinterID)
) ENGINE=InnoDB;

CREATE TABLE PrinterTypeDescription (
  PrinterTypeID int NOT NULL,
  PrinterTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (PrinterTypeID)
) ENGINE=InnoDB;

CREATE TABLE PrinterByTableZone (
  ZoneID varchar(50) NOT NULL,
  PrinterID int NOT NULL,
  PrinterName varchar(255) NOT NULL DEFAULT '',
  PrinterDeviceName varchar(255) NOT NULL DEFAULT '',
  IsOPOSPrinter tinyint NOT NULL DEFAULT 0,
  PrinterProperty varchar(255) NOT NULL DEFAULT '',
  PrinterStatus tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ZoneID, PrinterID)
) ENGINE=InnoDB;
