-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  MasterShop int NOT NULL DEFAULT 0,
  ShowInReport tinyint NOT NULL DEFAULT 0,
  MasterShopLink int NOT NULL DEFAULT 0,
  IPAddress varchar(50) NOT NULL DEFAULT '',
  ProductLevelOrder int NOT NULL DEFAULT 0,
  IsInv tinyint NOT NULL DEFAULT 0,
  DatabaseName varchar(100) NOT NULL DEFAULT '',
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
  MovementInStock tinyint NOT NULL DEFAULT 0,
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

-- Area C
CREATE TABLE CompanyProfile (
  CompanyID int NOT NULL,
  CompanyProvince varchar(100) NOT NULL DEFAULT '',
  CompanyVAT decimal(18,4) NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (CompanyID)
) ENGINE=InnoDB;

CREATE TABLE InventoryView (
  ViewFromProductLevelID int NOT NULL,
  InventoryID int NOT NULL,
  InventoryName varchar(255) NOT NULL DEFAULT '',
  DatabaseName varchar(100) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (ViewFromProductLevelID, InventoryID)
) ENGINE=InnoDB;

CREATE TABLE StaffPermission (
  StaffRoleID int NOT NULL,
  PermissionItemID int NOT NULL,
  PRIMARY KEY (StaffRoleID, PermissionItemID)
) ENGINE=InnoDB;

CREATE TABLE StaffRoleAccessInventory (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE StaffRoleViewInventory (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  ViewType int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID, ViewType)
) ENGINE=InnoDB;

CREATE TABLE StaffAccess (
  StaffRoleID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE StaffShopData (
  StaffID int NOT NULL,
  ProductLevelID int NOT NULL,
  PRIMARY KEY (StaffID, ProductLevelID)
) ENGINE=InnoDB;

CREATE TABLE ProductRegion (
  RegionID int NOT NULL,
  ProductLevelID int NOT NULL DEFAULT 0,
  RegionName varchar(255) NOT NULL DEFAULT '',
  IP_Connection varchar(50) NOT NULL DEFAULT '',
  AutoSend tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (RegionID)
) ENGINE=InnoDB;

CREATE TABLE SaleModeProductLevelProperty (
  ProductLevelID int NOT NULL,
  SaleModeID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, SaleModeID)
) ENGINE=InnoDB;

CREATE TABLE ProgramProperty (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyTypeID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProgramTypeID, PropertyID)
) ENGINE=InnoDB;

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL,
  PropertyValue decimal(18,4) NOT NULL DEFAULT 0,
  PropertyTextValue varchar(255) NOT NULL DEFAULT '',
  PropertyDateValue datetime NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
) ENGINE=InnoDB;

CREATE TABLE IDRangeType (
  IDRangeTypeID int NOT NULL,
  Description varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (IDRangeTypeID)
) ENGINE=InnoDB;

CREATE TABLE IDRange (
  ProductLevelID int NOT NULL,
  IDRangeTypeID int NOT NULL,
  MinID int NOT NULL DEFAULT 0,
  MaxID int NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductLevelID, IDRangeTypeID)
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
  PriceGroupID int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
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

CREATE TABLE Language (
  LangID int NOT NULL,
  LangName varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (LangID)
) ENGINE=InnoDB;

CREATE TABLE DocumentTypeGroup (
  DocumentTypeGroupID int NOT NULL,
  GroupHeader varchar(50) NOT NULL DEFAULT '',
  GroupName varchar(255) NOT NULL DEFAULT '',
  GroupProperty varchar(255) NOT NULL DEFAULT '',
  Ordering int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentTypeGroupID)
) ENGINE=InnoDB;

CREATE TABLE DocumentTypeGroupValue (
  DocumentTypeGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  PRIMARY KEY (DocumentTypeGroupID, DocumentTypeID)
) ENGINE=InnoDB;

CREATE TABLE SpaProductStaffNumber (
  ProductID int NOT NULL,
  StaffNumber int NOT NULL,
  DurationTime int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID, StaffNumber)
) ENGINE=InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductDeptOrdering int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductName1 varchar(255) NOT NULL DEFAULT '',
  ProductSet int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  PrepaidPrice decimal(18,4) NULL,
  MainPrice int NOT NULL DEFAULT 1,
  FromDate date NULL,
  ToDate date NULL,
  SaleMode int NOT NULL DEFAULT 1,
  PRIMARY KEY (ProductPriceID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ProductType int NOT NULL DEFAULT 0,
  Description varchar(255) NOT NULL DEFAULT '',
  ComponentLevel int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID)
) ENGINE=InnoDB;

CREATE TABLE ProductTypeName (
  ProductTypeID int NOT NULL,
  LangID int NOT NULL,
  ProductTypeName varchar(255) NOT NULL DEFAULT '',
  DisplayOrder int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID, LangID)
) ENGINE=InnoDB;

CREATE TABLE Property (
  ID int NOT NULL,
  MultiBranch int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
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
  PRIMARY KEY (MaterialLevelID)
) ENGINE=InnoDB;

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL,
  MaterialLevelID int NOT NULL DEFAULT 0,
  MaterialGroupCode varchar(50) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialGroupID)
) ENGINE=InnoDB;

CREATE TABLE MaterialDept (
  MaterialDeptID int NOT NULL,
  MaterialGroupID int NOT NULL DEFAULT 0,
  MaterialDeptCode varchar(50) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialDeptID)
) ENGINE=InnoDB;

CREATE TABLE Materials (
  MaterialID int NOT NULL,
  MaterialDeptID int NOT NULL DEFAULT 0,
  MaterialCode varchar(50) NOT NULL DEFAULT '',
  MaterialName varchar(255) NOT NULL DEFAULT '',
  UnitSmallID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID)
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
  UnitID int NOT NULL,
  UnitLargeID int NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  UnitLargeRatio decimal(18,4) NOT NULL DEFAULT 1,
  UnitSmallRatio decimal(18,4) NOT NULL DEFAULT 1,
  MaterialUnitRatioCode varchar(50) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UnitID)
) ENGINE=InnoDB;

CREATE TABLE ProductFixCommentData (
  ProductCode varchar(50) NOT NULL,
  CommentCode varchar(50) NOT NULL,
  PRIMARY KEY (ProductCode, CommentCode)
) ENGINE=InnoDB;

CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  StartDate date NULL,
  EndDate date NULL,
  PRIMARY KEY (PGroupID, ProductID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProductComponent (
  PGroupID int NOT NULL,
  ProductID int NOT NULL,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  PRIMARY KEY (PGroupID, ProductID, SaleMode, MaterialID)
) ENGINE=InnoDB;

CREATE TABLE ProductShopOverwrite (
  ProductID int NOT NULL,
  ShopID int NOT NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProductID, ShopID)
) ENGINE=InnoDB;
