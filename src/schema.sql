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
  IsInv tinyint NOT NULL DEFAULT 0,
  CalculateCostType int NOT NULL DEFAULT 0,
  DatabaseName varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  ShowInReport tinyint NOT NULL DEFAULT 0,
  ShopType int NOT NULL DEFAULT 0,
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
  ProductGroupTakeAway tinyint NOT NULL DEFAULT 0,
  PrintDeptForSession tinyint NOT NULL DEFAULT 0,
  PocketPCAvailable tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductGroupID)
) ENGINE=InnoDB;

CREATE TABLE SaleMode (
  SaleModeID int NOT NULL,
  SaleModeName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PrefixText varchar(50) NOT NULL DEFAULT '',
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
  UseNoRoundingPrice tinyint NOT NULL DEFAULT 0,
  AdjustAmountToPayType tinyint NOT NULL DEFAULT 0,
  OtherReceiptSkipExcludeVATAndServiceCharge tinyint NOT NULL DEFAULT 0,
  OtherReceiptHasCashInProductID int NOT NULL DEFAULT 0,
  OtherReceiptPrinterID int NOT NULL DEFAULT 0,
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

-- Staff, roles, texts and printers

CREATE TABLE Property (
  ID int NOT NULL,
  HeadOrBranch tinyint NOT NULL DEFAULT 0,
  SystemEditionID int NOT NULL DEFAULT 0,
  MultiBranch int NOT NULL DEFAULT 0,
  YearSetting int NOT NULL DEFAULT 0,
  SynTakeAwayServiceCharge tinyint NOT NULL DEFAULT 0,
  ImportDataToCopyTable tinyint NOT NULL DEFAULT 0,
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
  MinPerDay decimal(18,4) NOT NULL DEFAULT 0,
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
  VendorCode varchar(50) NOT NULL DEFAULT '',
  VendorFirstName varchar(255) NOT NULL DEFAULT '',
  VendorLastName varchar(255) NOT NULL DEFAULT '',
  VendorAddress1 varchar(255) NOT NULL DEFAULT '',
  VendorAddress2 varchar(255) NOT NULL DEFAULT '',
  VendorProvince int NOT NULL DEFAULT 0,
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

-- Per-branch overrides, bulk edit, tablet menu, price groups, licences and minimum stock.
-- Each *Overwrite table holds ProductLevelID plus every column of its source table (copied by name).

CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductOrdering int NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  ProductDesp text NULL,
  ProductPictureServer varchar(255) NULL DEFAULT '',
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
  ProductName1 varchar(255) NOT NULL DEFAULT '',
  ProductPocketName varchar(255) NULL,
  TakeAway int NOT NULL DEFAULT 0,
  ProductExpireDateTime datetime NULL,
  ProductEnableDateTime datetime NULL,
  ProductPictureClient varchar(255) NULL,
  DiscountAllow tinyint NOT NULL DEFAULT 0,
  ZeroPriceAllow tinyint NOT NULL DEFAULT 0,
  DurationTime int NOT NULL DEFAULT 0,
  RequireAddAmountForProduct tinyint NOT NULL DEFAULT 0,
  PrintFlexibleProductFromItsOwnPrinter tinyint NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  CanReturnProduct tinyint NOT NULL DEFAULT 0,
  DisplayAtCheckerSystem tinyint NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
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
  ProductPictureServer varchar(255) NULL DEFAULT '',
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
  ShopID int NOT NULL DEFAULT 0,
  ProductName1 varchar(255) NOT NULL DEFAULT '',
  ProductPocketName varchar(255) NULL,
  TakeAway int NOT NULL DEFAULT 0,
  ProductExpireDateTime datetime NULL,
  ProductEnableDateTime datetime NULL,
  ProductPictureClient varchar(255) NULL,
  DiscountAllow tinyint NOT NULL DEFAULT 0,
  ZeroPriceAllow tinyint NOT NULL DEFAULT 0,
  DurationTime int NOT NULL DEFAULT 0,
  RequireAddAmountForProduct tinyint NOT NULL DEFAULT 0,
  PrintFlexibleProductFromItsOwnPrinter tinyint NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  CanReturnProduct tinyint NOT NULL DEFAULT 0,
  DisplayAtCheckerSystem tinyint NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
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
  ProductDeptTakeAway tinyint NOT NULL DEFAULT 0,
  PrintProductForSession tinyint NOT NULL DEFAULT 0,
  PrintReceiptGroupingDept tinyint NOT NULL DEFAULT 0,
  PocketPCDeptAvailable tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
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
  ProductDeptTakeAway tinyint NOT NULL DEFAULT 0,
  PrintProductForSession tinyint NOT NULL DEFAULT 0,
  PrintReceiptGroupingDept tinyint NOT NULL DEFAULT 0,
  PocketPCDeptAvailable tinyint NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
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
  ProductGroupTakeAway tinyint NOT NULL DEFAULT 0,
  PrintDeptForSession tinyint NOT NULL DEFAULT 0,
  PocketPCAvailable tinyint NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, ProductGroupID)
) ENGINE=InnoDB;

CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice tinyint NOT NULL DEFAULT 1,
  SaleMode int NOT NULL DEFAULT 1,
  PriceRemark varchar(255) NOT NULL DEFAULT '',
  PrepaidPrice decimal(18,4) NULL DEFAULT 0,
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
  ShopID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, ProductPriceID, ProductID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  PropertyTextValue varchar(255) NOT NULL DEFAULT '',
  PropertyDateValue datetime NULL,
  UpdateDate datetime NULL,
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
  UpdateDate datetime NULL,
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
  SaleModeID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PRIMARY KEY (SaleMode, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SetGroupNo int NOT NULL DEFAULT 0,
  EndDate date NULL,
  SaleMode int NOT NULL DEFAULT 1,
  StartDate date NULL,
  SetGroupName varchar(255) NULL,
  RequireAddAmountForProduct int NOT NULL DEFAULT 0,
  RequireAddMinimumAmountForProduct int NOT NULL DEFAULT 0,
  AddingFromBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode)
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
  PComponentID int NOT NULL AUTO_INCREMENT,
  DataType int NOT NULL DEFAULT 0,
  AddingFromBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID),
  KEY (PComponentID)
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
  PComponentID int NOT NULL DEFAULT 0,
  DataType int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  AddingFromBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  MaterialGroupName varchar(255) NOT NULL DEFAULT '',
  MaterialGroupType int NOT NULL DEFAULT 0,
  MaterialLevelID int NOT NULL DEFAULT 0,
  MaterialGroupCode varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL,
  MaterialGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  MaterialDeptName varchar(255) NOT NULL DEFAULT '',
  MaterialDeptCode varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialDeptID)
) ENGINE=InnoDB;

CREATE TABLE Materials (
  MaterialID int NOT NULL,
  MaterialCode varchar(50) NOT NULL DEFAULT '',
  MaterialName varchar(255) NOT NULL DEFAULT '',
  MaterialDeptID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  MaterialTypeID int NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitLargeID int NOT NULL DEFAULT 0,
  MaterialCost decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ComponentLevel int NOT NULL DEFAULT 0,
  ProductType int NOT NULL DEFAULT 0,
  Description varchar(255) NOT NULL DEFAULT '',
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
  UnitLargeRatio decimal(18,4) NOT NULL DEFAULT 1,
  UnitID int NOT NULL AUTO_INCREMENT,
  MaterialUnitRatioCode varchar(50) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UnitLargeID, UnitSmallID),
  KEY (UnitID)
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
-- Stock documents, costing, exports, product links and inventory access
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
  StaffID int NOT NULL DEFAULT 0,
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
  GroupHeader varchar(50) NOT NULL DEFAULT '',
  GroupName varchar(255) NOT NULL DEFAULT '',
  GroupProperty varchar(255) NOT NULL DEFAULT '',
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
  LangFileLetter varchar(10) NULL,
  IsAvailable tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (LangID)
) ENGINE=InnoDB;

CREATE TABLE TermOfPayment (
  TermOfPaymentID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  Description varchar(255) NOT NULL DEFAULT '',
  TermHeader varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TermOfPaymentID, LangID)
) ENGINE=InnoDB;

CREATE TABLE MaterialType (
  MaterialTypeID int NOT NULL,
  LangID int NOT NULL DEFAULT 1,
  MaterialTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialTypeID, LangID)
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
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  PrefinishLargeAmount decimal(18,4) NOT NULL DEFAULT 0,
  PrefinishUnitLargeID int NOT NULL DEFAULT 0,
  SelMaterialLargeAmount decimal(18,4) NOT NULL DEFAULT 0,
  SelMaterialUnitLargeID int NOT NULL DEFAULT 0,
  IsAutoReduceStock int NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, SelMaterialID)
) ENGINE=InnoDB;

CREATE TABLE CommissionProducts (
  CommissionID int NOT NULL,
  ProductID int NOT NULL,
  CommAmount decimal(18,2) NOT NULL DEFAULT 0,
  CommPercent decimal(18,2) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (CommissionID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE PromotionBonusProduct (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  DiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0,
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
  DiscountAmount decimal(18,2) NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,2) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE RewardProducts (
  RewardPointID int NOT NULL,
  ProductID int NOT NULL,
  ProductPoints decimal(18,4) NOT NULL DEFAULT 0,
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
  ShopID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ZoneID)
) ENGINE=InnoDB;

CREATE TABLE TableNo (
  TableID int NOT NULL,
  ZoneID int NOT NULL DEFAULT 0,
  TableName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  TableNumber int NOT NULL DEFAULT 0,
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
  ShopID int NOT NULL DEFAULT 0,
  CloseComputerID int NOT NULL DEFAULT 0,
  ReceiptYear int NOT NULL DEFAULT 0,
  ReceiptMonth int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0,
  DocType int NOT NULL DEFAULT 8,
  MemberDiscountID int NOT NULL DEFAULT 0,
  TransactionStatusID int NOT NULL DEFAULT 2,
  ReceiptTotalAmount decimal(18,4) NOT NULL DEFAULT 0,
  ReceiptSalePrice decimal(18,4) NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  CommStaffID int NOT NULL DEFAULT 0,
  NoCustomer int NOT NULL DEFAULT 0,
  TransactionName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 1,
  OtherFoodName varchar(255) NOT NULL DEFAULT '',
  ProductSetType int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  StartTime datetime NULL,
  DurationTime int NOT NULL DEFAULT 0,
  VATType tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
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
  CMTransactionID int NOT NULL DEFAULT 0,
  CMComputerID int NOT NULL DEFAULT 0,
  MemberID int NOT NULL DEFAULT 0,
  PayAmount decimal(18,4) NOT NULL DEFAULT 0,
  PayDate date NULL,
  PRIMARY KEY (PayID, CMTransactionID, CMComputerID)
) ENGINE=InnoDB;

CREATE TABLE PayDetail (
  PayDetailID int NOT NULL AUTO_INCREMENT,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  PayTypeID int NOT NULL DEFAULT 0,
  PayAmount decimal(18,4) NOT NULL DEFAULT 0,
  PaidByName varchar(255) NOT NULL DEFAULT '',
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  Paid tinyint NOT NULL DEFAULT 0,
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
  MemberID int NOT NULL DEFAULT 0,
  PackageDisplayName varchar(255) NULL,
  PackageNote varchar(255) NOT NULL DEFAULT '',
  VATType int NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE PackageHistory (
  PackageHistoryID int NOT NULL AUTO_INCREMENT,
  PackageID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  PackageStatus int NOT NULL DEFAULT 0,
  CommissionPrice decimal(18,4) NOT NULL DEFAULT 0,
  CommissionPriceVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageHistoryID, PackageID, ProductLevelID)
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

-- Shop cloning, document types, prices, material units and shop lists
CREATE TABLE CompanyProfile (
  CompanyID int NOT NULL,
  CompanyProvince varchar(100) NOT NULL DEFAULT '',
  CompanyVAT decimal(18,4) NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  CompanyName varchar(255) NOT NULL DEFAULT '',
  CompanyAddress1 varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (CompanyID)
) ENGINE=InnoDB;

CREATE TABLE ProductRegion (
  RegionID int NOT NULL,
  ProductLevelID int NOT NULL DEFAULT 0,
  RegionName varchar(255) NOT NULL DEFAULT '',
  IP_Connection varchar(50) NOT NULL DEFAULT '',
  AutoSend tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (RegionID)
) ENGINE=InnoDB;

CREATE TABLE ProgramProperty (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  PropertyName varchar(255) NOT NULL DEFAULT '',
  KeyTypeID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProgramTypeID, PropertyID)
) ENGINE=InnoDB;

CREATE TABLE IDRangeType (
  IDRangeTypeID int NOT NULL,
  Description varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (IDRangeTypeID)
) ENGINE=InnoDB;

CREATE TABLE ReceiptHeaderFooter (
  ID int NOT NULL,
  TextInLine varchar(255) NULL,
  LineType int NOT NULL DEFAULT 0,
  LineOrder int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

CREATE TABLE ReceiptHeaderFooterDescription (
  LineType int NOT NULL,
  Description varchar(255) NOT NULL DEFAULT '',
  HeaderOrFooter tinyint NOT NULL DEFAULT 0,
  AutoGen tinyint NOT NULL DEFAULT 1,
  GlobalConfig tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (LineType)
) ENGINE=InnoDB;

CREATE TABLE PromotionPriceGroup (
  PriceGroupID int NOT NULL AUTO_INCREMENT,
  Deleted tinyint NOT NULL DEFAULT 0,
  PromotionPriceName varchar(255) NOT NULL DEFAULT '',
  Activated tinyint NOT NULL DEFAULT 0,
  AmountType int NOT NULL DEFAULT 0,
  PriceToDate datetime NULL,
  UpdateDate datetime NULL,
  PromotionGroupID int NOT NULL DEFAULT 0,
  PriceFromDate datetime NULL,
  PriceFromTime time NULL,
  PriceToTime time NULL,
  PercentDiscount decimal(18,4) NOT NULL DEFAULT 0,
  DiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  WeeklyString varchar(50) NULL,
  MonthlyString varchar(100) NULL,
  PriceType int NOT NULL DEFAULT 0,
  InputBy int NOT NULL DEFAULT 0,
  UpdateBy int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  AllowOtherPromo tinyint NOT NULL DEFAULT 0,
  AllowOtherPromoSameLV tinyint NOT NULL DEFAULT 0,
  GolfPromo tinyint NOT NULL DEFAULT 0,
  CalculateVATWhenFreeBill tinyint NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  PriceAmount decimal(18,4) NOT NULL DEFAULT 0,
  OverPrice decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductDiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupID)
) ENGINE=InnoDB;

CREATE TABLE PromotionShopLink (
  PriceGroupID int NOT NULL,
  ShopID int NOT NULL,
  PRIMARY KEY (PriceGroupID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE RewardPointSetting (
  RewardSettingID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (RewardSettingID)
) ENGINE=InnoDB;

CREATE TABLE RewardPointShopLink (
  RewardSettingID int NOT NULL,
  ShopID int NOT NULL,
  PRIMARY KEY (RewardSettingID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE RedeemPointSetting (
  RedeemID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (RedeemID)
) ENGINE=InnoDB;

CREATE TABLE RedeemPointShopLink (
  RedeemID int NOT NULL,
  ShopID int NOT NULL,
  PRIMARY KEY (RedeemID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE QRSurvey_ShopLink (
  SettingID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (SettingID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE KDS_SaleModePropertySetting (
  ProductLevelID int NOT NULL,
  SaleModeID int NOT NULL,
  PRIMARY KEY (ProductLevelID, SaleModeID)
) ENGINE=InnoDB;

CREATE TABLE KDS_ProductSetting (
  ProductLevelID int NOT NULL,
  ProductID int NOT NULL,
  PRIMARY KEY (ProductLevelID, ProductID)
) ENGINE=InnoDB;

CREATE TABLE ComputerName (
  ComputerID int NOT NULL,
  ComputerName varchar(255) NOT NULL DEFAULT '',
  RegistrationNumber varchar(100) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  ProductLevelID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PayTypeAvailable varchar(255) NOT NULL DEFAULT '',
  DiscountTypeAvailable varchar(255) NOT NULL DEFAULT '',
  PayTypeDefault int NOT NULL DEFAULT 0,
  PRIMARY KEY (ComputerID)
) ENGINE=InnoDB;

CREATE TABLE ComputerAccess (
  ComputerID int NOT NULL,
  ProductLevelID int NOT NULL,
  StockToInvID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ComputerID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE CheckerAccessPrinter (
  ComputerID int NOT NULL,
  PrinterID int NOT NULL,
  PRIMARY KEY (ComputerID, PrinterID)
) ENGINE=InnoDB;

CREATE TABLE ProductGroupByComputer (
  ComputerID int NOT NULL,
  ProductGroupCode varchar(50) NOT NULL,
  PRIMARY KEY (ComputerID, ProductGroupCode)
) ENGINE=InnoDB;

CREATE TABLE SpaProductStaffNumber (
  ProductID int NOT NULL,
  StaffNumber int NOT NULL,
  DurationTime int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID, StaffNumber)
) ENGINE=InnoDB;

CREATE TABLE ProductTypeName (
  ProductTypeID int NOT NULL,
  LangID int NOT NULL,
  ProductTypeName varchar(255) NOT NULL DEFAULT '',
  DisplayOrder int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID, LangID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDocumentTypeUnitSetting (
  SettingGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  MaterialID int NOT NULL,
  SelectUnitLargeID int NOT NULL,
  UnitSmallID int NOT NULL DEFAULT 0,
  IsDefault tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (SettingGroupID, DocumentTypeID, MaterialID, SelectUnitLargeID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDocumentTypeUnitSettingGroup (
  SettingGroupID int NOT NULL,
  SettingGroupName varchar(255) NOT NULL DEFAULT '',
  SettingGroupNote varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (SettingGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDocumentTypeUnitSettingShop (
  SettingGroupID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (SettingGroupID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE MaterialLevel (
  MaterialLevelID int NOT NULL,
  MaterialLevelCode varchar(50) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  MaterialLevelName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (MaterialLevelID)
) ENGINE=InnoDB;

CREATE TABLE ProductFixCommentData (
  ProductCode varchar(50) NOT NULL,
  CommentCode varchar(50) NOT NULL,
  PRIMARY KEY (ProductCode, CommentCode)
) ENGINE=InnoDB;
-- Preferences

CREATE TABLE SystemType (
  SystemTypeID int NOT NULL,
  SystemTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (SystemTypeID)
) ENGINE=InnoDB;

CREATE TABLE SystemEdition (
  SystemEditionID int NOT NULL,
  SystemEditionName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (SystemEditionID)
) ENGINE=InnoDB;

CREATE TABLE DisplayListMemberDescription (
  DisplayID int NOT NULL,
  DisplayName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (DisplayID)
) ENGINE=InnoDB;

CREATE TABLE DiscountType (
  TypeID int NOT NULL,
  DiscountTypeName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TypeID)
) ENGINE=InnoDB;

CREATE TABLE UDDType (
  UDDTypeID int NOT NULL,
  UDDTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UDDTypeID)
) ENGINE=InnoDB;

CREATE TABLE UDDProp (
  UDDPropID int NOT NULL,
  UDDPropName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UDDPropID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineDataGroup (
  UDDGID int NOT NULL,
  UDDGName varchar(255) NOT NULL DEFAULT '',
  UDDGOrder int NOT NULL DEFAULT 0,
  MemberOrStaff int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UDDGID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineData (
  UDDID int NOT NULL,
  UDDGID int NOT NULL DEFAULT 0,
  UDDName varchar(255) NOT NULL DEFAULT '',
  UDDTypeID int NOT NULL DEFAULT 0,
  UDDPropID int NOT NULL DEFAULT 0,
  MemberOrStaff int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UDDID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineOption (
  OptionID int NOT NULL,
  UDDID int NOT NULL DEFAULT 0,
  OptionName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (OptionID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineValue (
  MemberStaffID int NOT NULL,
  MemberOrStaff int NOT NULL DEFAULT 0,
  UDDID int NOT NULL,
  UDVText varchar(255) NULL,
  UDVValue decimal(18,4) NOT NULL DEFAULT 0,
  OptionID int NOT NULL DEFAULT 0,
  UDVDate date NULL,
  HistoryGroupID int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  InputStaff int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE Members (
  MemberID int NOT NULL,
  MemberFirstName varchar(255) NOT NULL DEFAULT '',
  MemberCode varchar(50) NOT NULL DEFAULT '',
  MemberGroupID int NOT NULL DEFAULT 0,
  MemberPassword varchar(255) NOT NULL DEFAULT '',
  MemberLastName varchar(255) NOT NULL DEFAULT '',
  MemberGender int NOT NULL DEFAULT 0,
  MemberAddress1 varchar(255) NOT NULL DEFAULT '',
  MemberAddress2 varchar(255) NOT NULL DEFAULT '',
  MemberCity varchar(255) NOT NULL DEFAULT '',
  MemberProvince int NOT NULL DEFAULT 0,
  MemberZipCode varchar(20) NOT NULL DEFAULT '',
  MemberTelephone varchar(50) NOT NULL DEFAULT '',
  MemberMobile varchar(50) NOT NULL DEFAULT '',
  MemberEmail varchar(255) NOT NULL DEFAULT '',
  MemberFax varchar(50) NOT NULL DEFAULT '',
  MemberBirthDay date NULL,
  InputDate datetime NULL,
  MemberExpiration date NULL,
  MemberAdditional varchar(255) NOT NULL DEFAULT '',
  MemberIDNumber varchar(50) NOT NULL DEFAULT '',
  MemberIDIssueDate date NULL,
  MemberIDExpiration date NULL,
  MemberBlood varchar(10) NOT NULL DEFAULT '',
  Activated tinyint NOT NULL DEFAULT 1,
  InsertAtProductLevelID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (MemberID)
) ENGINE=InnoDB;

CREATE TABLE DepositBank (
  BankID int NOT NULL,
  BankName varchar(255) NOT NULL DEFAULT '',
  BankDesp varchar(255) NOT NULL DEFAULT '',
  BankAccountNo varchar(100) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (BankID)
) ENGINE=InnoDB;

CREATE TABLE DepositShopBank (
  ShopID int NOT NULL,
  BankID int NOT NULL,
  DefaultBank int NOT NULL DEFAULT 0,
  PRIMARY KEY (ShopID, DefaultBank)
) ENGINE=InnoDB;

CREATE TABLE ProductNewGroupType (
  ProductNewGroupType int NOT NULL,
  ProductNewGroupTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProductNewGroupType)
) ENGINE=InnoDB;

CREATE TABLE ProductNewGroup (
  ProductNewGroupID int NOT NULL,
  ProductNewGroupName varchar(255) NOT NULL DEFAULT '',
  ProductNewGroupType int NOT NULL DEFAULT 0,
  ProductNewGroupOrdering int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductNewGroupID)
) ENGINE=InnoDB;

CREATE TABLE ProductNewGroupMapping (
  ProductNewGroupID int NOT NULL,
  ProductDeptCode varchar(50) NOT NULL,
  PRIMARY KEY (ProductNewGroupID, ProductDeptCode)
) ENGINE=InnoDB;

CREATE TABLE ExpenseMaterial (
  PMGroupID int NOT NULL,
  PMMaterialGroupID int NOT NULL,
  PRIMARY KEY (PMGroupID, PMMaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE ExpenseProduct (
  PMGroupID int NOT NULL,
  PMProductGroupCode varchar(50) NOT NULL,
  PRIMARY KEY (PMGroupID, PMProductGroupCode)
) ENGINE=InnoDB;
-- Members, member groups, dynamic member data, on-account payments, smart cards and service packages

CREATE TABLE MemberGroup (
  MemberGroupID int NOT NULL,
  MemberGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MemberGroupID)
) ENGINE=InnoDB;

CREATE TABLE MemberGroupProp (
  MemberGroupID int NOT NULL,
  MemberShopID int NOT NULL,
  PRIMARY KEY (MemberGroupID, MemberShopID)
) ENGINE=InnoDB;

CREATE TABLE MemberGroupAccess (
  MemberGroupID int NOT NULL,
  ProductLevelID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE HistoryOfChangeMemberCode (
  MemberID int NOT NULL,
  ChangeFromMemberCode varchar(50) NOT NULL DEFAULT ''
) ENGINE=InnoDB;

CREATE TABLE MemberSearchColumn (
  StaffID int NOT NULL,
  UDDID int NOT NULL,
  Ordering int NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffID, UDDID)
) ENGINE=InnoDB;

CREATE TABLE MemberFrontUDD (
  UDDID int NOT NULL,
  Ordering int NOT NULL DEFAULT 0,
  Required tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UDDID)
) ENGINE=InnoDB;

-- Only SmartCard has Deleted and only SmartcardHistory has MoneyValue: the card list names both unqualified.
CREATE TABLE SmartcardUserType (
  SmartcardTypeID int NOT NULL,
  Description varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (SmartcardTypeID)
) ENGINE=InnoDB;

CREATE TABLE SmartCard (
  SmartcardID int NOT NULL,
  UserType int NOT NULL DEFAULT 0,
  UserID int NOT NULL DEFAULT 0,
  Activated tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (SmartcardID, UserType)
) ENGINE=InnoDB;

CREATE TABLE SmartcardHistory (
  SmartcardID int NOT NULL,
  UserType int NOT NULL DEFAULT 0,
  MoneyValue decimal(18,4) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE OrderStaffDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  StaffID int NOT NULL,
  StartTime datetime NULL,
  DurationTime int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE PackageHistoryRecord (
  HistoryRecordID int NOT NULL,
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  PackageHistoryID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  HistoryStatus int NOT NULL DEFAULT 0,
  CommissionPrice decimal(18,4) NOT NULL DEFAULT 0,
  CommissionPriceVAT decimal(18,4) NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  Comment varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (HistoryRecordID, PackageID, ProductLevelID)
) ENGINE=InnoDB;
-- Catalogue, units, stock documents, components and prices (src/CCategory.vb, .2 .. .8).

CREATE TABLE VendorGroup (
  VendorGroupID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  VendorGroupCode varchar(50) NOT NULL DEFAULT '',
  VendorGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (VendorGroupID, ShopID)
) ENGINE=InnoDB;

CREATE TABLE SubRoom (
  RoomID int NOT NULL,
  SubRoomNumber int NOT NULL,
  PRIMARY KEY (RoomID, SubRoomNumber)
) ENGINE=InnoDB;

CREATE TABLE DummyDate (
  DummyDate date NULL
) ENGINE=InnoDB;

-- Promotions, vouchers and commissions (src/CPromotions*.vb). Columns named unqualified in joins stay unique
-- across the joined tables; positional INSERTs rely on the column order of CommReports_Temp, CommSummary and
-- CommCompensate_Temp.

CREATE TABLE PromotionGroup (
  PromotionGroupID int NOT NULL,
  PromotionGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PromotionGroupID)
) ENGINE=InnoDB;

CREATE TABLE PromotionDiscountType (
  TypeID int NOT NULL,
  TypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TypeID)
) ENGINE=InnoDB;

CREATE TABLE PromotionLink (
  PriceGroupID int NOT NULL,
  LinkID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE VoucherDetail (
  VoucherTypeID int NOT NULL,
  VoucherTypeName varchar(255) NOT NULL DEFAULT '',
  VoucherHeader varchar(50) NOT NULL DEFAULT '',
  SoldVoucher int NOT NULL DEFAULT 0,
  ExpireDate datetime NULL,
  InputBy int NOT NULL DEFAULT 0,
  UpdateBy int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  Activated tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  ReuseCoupon tinyint NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  Price decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (VoucherTypeID)
) ENGINE=InnoDB;

CREATE TABLE Vouchers (
  VoucherID int NOT NULL,
  VoucherTypeID int NOT NULL,
  ComputerID int NOT NULL DEFAULT 0,
  Used int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE VoucherRange (
  VoucherTypeID int NOT NULL,
  StartNo int NOT NULL,
  EndNo int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE PayByVoucher (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  VoucherTypeID int NOT NULL,
  VoucherID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE OrderCommissionDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CommPrice decimal(18,4) NOT NULL DEFAULT 0,
  CommPriceVAT decimal(18,4) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE Commission (
  CommissionID int NOT NULL AUTO_INCREMENT,
  CommissionName varchar(255) NOT NULL DEFAULT '',
  FromDate datetime NULL,
  ToDate datetime NULL,
  FromTime datetime NULL,
  ToTime datetime NULL,
  WeeklyString varchar(50) NULL,
  MonthlyString varchar(100) NULL,
  Activated tinyint NOT NULL DEFAULT 0,
  InputBy int NOT NULL DEFAULT 0,
  UpdateBy int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  BasedSalary int NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  BasedOn int NOT NULL DEFAULT 0,
  ShopPercent decimal(18,4) NOT NULL DEFAULT 0,
  StaffPercent decimal(18,4) NOT NULL DEFAULT 0,
  CommStaffType int NOT NULL DEFAULT 0,
  PRIMARY KEY (CommissionID)
) ENGINE=InnoDB;

CREATE TABLE CommissionType (
  TypeID int NOT NULL,
  TypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TypeID)
) ENGINE=InnoDB;

CREATE TABLE CommissionStaff (
  CommissionID int NOT NULL,
  StaffID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE CommissionLevels (
  CommLevelID int NOT NULL AUTO_INCREMENT,
  CommissionID int NOT NULL DEFAULT 0,
  CommLevelStart decimal(18,2) NOT NULL DEFAULT 0,
  CommLevelEnd decimal(18,2) NOT NULL DEFAULT 0,
  CommLevelPercent decimal(18,2) NOT NULL DEFAULT 0,
  CommLevelOverPercent decimal(18,2) NOT NULL DEFAULT 0,
  CommExtra decimal(18,2) NOT NULL DEFAULT 0,
  CommExtraAOrP tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (CommLevelID)
) ENGINE=InnoDB;

CREATE TABLE CommissionMinimum (
  ProductID int NOT NULL,
  MinimumAmount decimal(18,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE CommissionTarget (
  CommissionID int NOT NULL,
  ProductLevelID int NOT NULL,
  TargetMonth int NOT NULL,
  TargetYear int NOT NULL,
  TargetAmount decimal(18,2) NOT NULL DEFAULT 0,
  AboveTargetPercent decimal(18,2) NOT NULL DEFAULT 0,
  BelowTargetPercent decimal(18,2) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE CommissionBrachTotalTemp (
  CommissionID int NOT NULL,
  ProductLevelID int NOT NULL,
  SessionID varchar(100) NOT NULL DEFAULT '',
  BranchTotalSale decimal(18,2) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE CommReports (
  CommissionID int NULL,
  ProductLevelID int NOT NULL DEFAULT 0,
  CommStaffType int NOT NULL DEFAULT 0,
  TotalStaff int NOT NULL DEFAULT 1,
  StaffID int NULL,
  StaffRoleID int NULL,
  StaffRoleName varchar(255) NULL,
  StaffFirstName varchar(255) NULL,
  StaffLastName varchar(255) NULL,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  SaleDate datetime NULL,
  StartTime datetime NULL,
  DurationTime int NULL,
  SessionID varchar(100) NOT NULL DEFAULT ''
) ENGINE=InnoDB;

CREATE TABLE CommReports_Temp (
  CommissionID int NULL,
  CommStaffType int NOT NULL DEFAULT 0,
  StaffID int NULL,
  TotalStaff int NOT NULL DEFAULT 1,
  StaffRoleID int NULL,
  StaffRoleName varchar(255) NULL,
  StaffFirstName varchar(255) NULL,
  StaffLastName varchar(255) NULL,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  SaleDate datetime NULL,
  StartTime datetime NULL,
  DurationTime int NULL,
  SessionID varchar(100) NOT NULL DEFAULT '',
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE CommSummary (
  CommissionID int NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  StaffRoleID int NOT NULL DEFAULT 0,
  StaffRoleName varchar(255) NULL,
  StaffFirstName varchar(255) NULL,
  StaffLastName varchar(255) NULL,
  SubTotalSale decimal(18,4) NOT NULL DEFAULT 0,
  CommValue decimal(18,4) NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  SessionID varchar(100) NOT NULL DEFAULT '',
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE CommCompensate_Temp (
  SaleDate datetime NULL,
  StaffID int NOT NULL DEFAULT 0,
  MinPerDay decimal(18,4) NOT NULL DEFAULT 0,
  CommValue decimal(18,4) NOT NULL DEFAULT 0,
  CompensateAmount decimal(18,4) NOT NULL DEFAULT 0,
  SessionID varchar(100) NOT NULL DEFAULT '',
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE DiscountButton (
  ID int NOT NULL,
  Type int NOT NULL DEFAULT 0,
  Discount decimal(18,4) NOT NULL DEFAULT 0,
  MemberStaffCode varchar(50) NULL,
  CouponTypeName varchar(255) NULL,
  CouponHeader varchar(255) NULL,
  ButtonOrder int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- ServiceReports reads the row with ID 1.

CREATE TABLE BankName (
  BankNameID int NOT NULL,
  BankName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (BankNameID)
) ENGINE=InnoDB;
