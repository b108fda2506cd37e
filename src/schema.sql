-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  ProductLevelOrder int NOT NULL DEFAULT 0,
  MasterShop int NOT NULL DEFAULT 0,
  MasterShopLink int NOT NULL DEFAULT 0,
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
  ProductGroupActivate tinyint NOT NULL DEFAULT 1,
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

-- Area D: per-branch overrides, bulk edit, tablet menu, price groups, licences and minimum stock.
-- Each *Overwrite table holds ProductLevelID plus every column of its source table (copied by name).

CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductOrdering int NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  ProductDesp text NULL,
  ProductPictureServer varchar(255) NOT NULL DEFAULT '',
  PrinterID varchar(50) NOT NULL DEFAULT '',
  PrintGroup int NOT NULL DEFAULT 0,
  VATType int NOT NULL DEFAULT 0,
  HasServiceCharge tinyint NOT NULL DEFAULT 0,
  ProductActivate tinyint NOT NULL DEFAULT 1,
  SaleMode1 tinyint NOT NULL DEFAULT 1,
  SaleMode2 tinyint NOT NULL DEFAULT 1,
  SaleMode3 tinyint NOT NULL DEFAULT 1,
  SaleMode4 tinyint NOT NULL DEFAULT 1,
  SaleMode5 tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductShopOverwrite (
  ProductLevelID int NOT NULL,
  ProductID int NOT NULL,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductOrdering int NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  ProductDesp text NULL,
  ProductPictureServer varchar(255) NOT NULL DEFAULT '',
  PrinterID varchar(50) NOT NULL DEFAULT '',
  PrintGroup int NOT NULL DEFAULT 0,
  VATType int NOT NULL DEFAULT 0,
  HasServiceCharge tinyint NOT NULL DEFAULT 0,
  ProductActivate tinyint NOT NULL DEFAULT 1,
  SaleMode1 tinyint NOT NULL DEFAULT 1,
  SaleMode2 tinyint NOT NULL DEFAULT 1,
  SaleMode3 tinyint NOT NULL DEFAULT 1,
  SaleMode4 tinyint NOT NULL DEFAULT 1,
  SaleMode5 tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductLevelID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductDeptOrdering int NOT NULL DEFAULT 0,
  ProductDeptActivate tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE ProductDeptOverwrite (
  ProductLevelID int NOT NULL,
  ProductDeptID int NOT NULL,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductDeptOrdering int NOT NULL DEFAULT 0,
  ProductDeptActivate tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE ProductGroupOverwrite (
  ProductLevelID int NOT NULL,
  ProductGroupID int NOT NULL,
  ProductGroupCode varchar(50) NOT NULL DEFAULT '',
  ProductGroupName varchar(255) NOT NULL DEFAULT '',
  IsComment tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  ProductGroupOrdering int NOT NULL DEFAULT 0,
  ProductGroupActivate tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (ProductLevelID, ProductGroupID)
) ENGINE=InnoDB;

CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 1,
  SaleMode int NOT NULL DEFAULT 1,
  PriceRemark varchar(255) NOT NULL DEFAULT '',
  PrepaidPrice decimal(18,4) NOT NULL DEFAULT 0,
  FromDate date NOT NULL,
  ToDate date NOT NULL,
  PRIMARY KEY (ProductPriceID, ProductID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProductPriceOverwrite (
  ProductLevelID int NOT NULL,
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 1,
  SaleMode int NOT NULL DEFAULT 1,
  PriceRemark varchar(255) NOT NULL DEFAULT '',
  PrepaidPrice decimal(18,4) NOT NULL DEFAULT 0,
  FromDate date NOT NULL,
  ToDate date NOT NULL,
  PRIMARY KEY (ProductLevelID, ProductPriceID, ProductID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
) ENGINE=InnoDB;

-- Price IDs of a level's products come from its range with IDRangeTypeID 3.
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
  MenuGroupName_0 varchar(255) NOT NULL DEFAULT '',
  MenuGroupName_1 varchar(255) NOT NULL DEFAULT '',
  MenuGroupOrdering int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  Activate tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (MenuGroupID)
) ENGINE=InnoDB;

CREATE TABLE MenuDept (
  MenuDeptID int NOT NULL,
  MenuGroupID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  MenuDeptName_0 varchar(255) NOT NULL DEFAULT '',
  MenuDeptName_1 varchar(255) NOT NULL DEFAULT '',
  MenuDeptOrdering int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  Activate tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (MenuDeptID)
) ENGINE=InnoDB;

CREATE TABLE MenuItem (
  MenuItemID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  MenuDeptID int NOT NULL DEFAULT 0,
  MenuGroupID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  MenuName_0 varchar(255) NOT NULL DEFAULT '',
  MenuName_1 varchar(255) NOT NULL DEFAULT '',
  MenuDesc_0 varchar(255) NULL,
  MenuDesc_1 varchar(255) NULL,
  MenuImageLink varchar(255) NOT NULL DEFAULT '',
  MenuItemOrdering int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  Activate tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (MenuItemID)
) ENGINE=InnoDB;

-- One row per sale mode and shop; the caller's property columns (ColData) come on top of these two.
CREATE TABLE SaleModeProductLevelProperty (
  SaleMode int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (SaleMode, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SetGroupNo int NOT NULL DEFAULT 0,
  EndDate date NULL,
  PRIMARY KEY (PGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductComponent (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductComponentOverwrite (
  ProductLevelID int NOT NULL,
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL,
  MaterialGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialDeptID)
) ENGINE=InnoDB;

CREATE TABLE Materials (
  MaterialID int NOT NULL,
  MaterialCode varchar(50) NOT NULL DEFAULT '',
  MaterialName varchar(255) NOT NULL DEFAULT '',
  MaterialDeptID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ComponentLevel int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID)
) ENGINE=InnoDB;

CREATE TABLE UnitSmall (
  UnitSmallID int NOT NULL,
  UnitSmallName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitSmallID)
) ENGINE=InnoDB;

CREATE TABLE UnitLarge (
  UnitLargeID int NOT NULL,
  UnitLargeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UnitLargeID)
) ENGINE=InnoDB;

CREATE TABLE UnitRatio (
  UnitLargeID int NOT NULL,
  UnitSmallID int NOT NULL,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (UnitLargeID, UnitSmallID)
) ENGINE=InnoDB;

CREATE TABLE ProductLevelLinkProductGroup (
  ProductGroupID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (ProductGroupID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE MaterialCostGroup (
  MaterialCostGroupID int NOT NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (MaterialCostGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialCostGroupLinkInventory (
  MaterialCostGroupID int NOT NULL,
  InventoryID int NOT NULL,
  PRIMARY KEY (MaterialCostGroupID, InventoryID)
) ENGINE=InnoDB;

CREATE TABLE MaterialTransferPriceGroup (
  MaterialCostGroupID int NOT NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (MaterialCostGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialTransferPriceGroupLinkInventory (
  MaterialCostGroupID int NOT NULL,
  InventoryID int NOT NULL,
  PRIMARY KEY (MaterialCostGroupID, InventoryID)
) ENGINE=InnoDB;

CREATE TABLE ProductCostGroup (
  ProductCostGroupID int NOT NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductCostGroupID)
) ENGINE=InnoDB;

CREATE TABLE ProductCostGroupLinkShop (
  ProductCostGroupID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (ProductCostGroupID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE MaterialMinimumStockGroup (
  MinimumStockGroupID int NOT NULL,
  MinimumStockGroupName varchar(255) NOT NULL DEFAULT '',
  InsertStaffID int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateStaffID int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MinimumStockGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialMinimumStockGroupLinkInventory (
  MinimumStockGroupID int NOT NULL,
  InventoryID int NOT NULL,
  PRIMARY KEY (MinimumStockGroupID, InventoryID)
) ENGINE=InnoDB;

CREATE TABLE MaterialMinimumStockTable (
  MinimumStockGroupID int NOT NULL,
  MaterialID int NOT NULL,
  SelectUnitLargeID int NOT NULL DEFAULT 0,
  MinimumStock decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  DefaultForRefillStock decimal(18,4) NOT NULL DEFAULT 0,
  MaximumForRefillStock decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (MinimumStockGroupID, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductPriceGroup (
  PriceGroupID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupID)
) ENGINE=InnoDB;

CREATE TABLE ProductPriceGroupDate (
  PriceGroupDateID int NOT NULL,
  FromDate date NOT NULL,
  ToDate date NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupDateID)
) ENGINE=InnoDB;

CREATE TABLE ProductPriceGroupData (
  PriceGroupDateID int NOT NULL,
  PriceGroupID int NOT NULL,
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 1,
  SaleMode int NOT NULL DEFAULT 1,
  PriceRemark varchar(255) NOT NULL DEFAULT '',
  PrepaidPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupDateID, PriceGroupID, ProductPriceID, ProductID, SaleMode)
) ENGINE=InnoDB;

-- ShopID first: the licence check adds missing columns with ALTER ... AFTER, in this order.
CREATE TABLE ShopExtData (
  ShopID int NOT NULL,
  UUID varchar(50) NULL,
  DeviceCode varchar(50) NULL,
  LicenseCode varchar(50) NULL,
  RegisterCode varchar(50) NULL,
  LicenseExpireDate datetime NULL,
  LicenseStatus tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ShopID)
) ENGINE=InnoDB;
