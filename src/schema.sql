-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  ShopType int NOT NULL DEFAULT 0,
  MasterShop int NOT NULL DEFAULT 0,
  MasterShopLink int NOT NULL DEFAULT 0,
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
  ProductGroupActivate tinyint NOT NULL DEFAULT 0,
  ProductGroupTakeAway tinyint NOT NULL DEFAULT 0,
  ProductGroupOrdering int NOT NULL DEFAULT 0,
  PrintDeptForSession tinyint NOT NULL DEFAULT 0,
  PocketPCAvailable tinyint NOT NULL DEFAULT 0,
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

-- Area H
CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductDeptActivate tinyint NOT NULL DEFAULT 0,
  ProductDeptTakeAway tinyint NOT NULL DEFAULT 0,
  ProductDeptOrdering int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PrintProductForSession tinyint NOT NULL DEFAULT 0,
  PrintReceiptGroupingDept tinyint NOT NULL DEFAULT 0,
  PocketPCDeptAvailable tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

-- ProductID and ProductDeptID first: copies insert by position.
CREATE TABLE Products (
  ProductID int NOT NULL,
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductName1 varchar(255) NOT NULL DEFAULT '',
  ProductPocketName varchar(255) NULL,
  TakeAway int NOT NULL DEFAULT 0,
  HasServiceCharge tinyint NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  ProductExpireDateTime datetime NULL,
  ProductEnableDateTime datetime NULL,
  ProductPictureServer varchar(255) NULL,
  ProductPictureClient varchar(255) NULL,
  DiscountAllow tinyint NOT NULL DEFAULT 0,
  ZeroPriceAllow tinyint NOT NULL DEFAULT 0,
  ProductActivate tinyint NOT NULL DEFAULT 0,
  PrinterID int NOT NULL DEFAULT 0,
  PrintGroup int NOT NULL DEFAULT 0,
  VATType int NOT NULL DEFAULT 0,
  DurationTime int NOT NULL DEFAULT 0,
  ProductDesp text NULL,
  RequireAddAmountForProduct tinyint NOT NULL DEFAULT 0,
  PrintFlexibleProductFromItsOwnPrinter tinyint NOT NULL DEFAULT 0,
  ProductOrdering int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  CanReturnProduct tinyint NOT NULL DEFAULT 0,
  DisplayAtCheckerSystem tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL,
  InsertDate datetime NULL,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB;

CREATE TABLE ProductType (
  ProductTypeID int NOT NULL,
  ComponentLevel int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID)
) ENGINE=InnoDB;

-- ProductPriceID and ProductID first: copies insert by position.
CREATE TABLE ProductPrice (
  ProductPriceID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  ProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  MainPrice decimal(18,4) NOT NULL DEFAULT 0,
  PriceRemark varchar(255) NULL,
  SaleMode int NOT NULL DEFAULT 1,
  PrepaidPrice decimal(18,4) NOT NULL DEFAULT 0,
  FromDate datetime NULL,
  ToDate datetime NULL,
  PRIMARY KEY (ProductPriceID)
) ENGINE=InnoDB;

-- PGroupID and ProductID first: copies insert by position. EndDate NULL is the open group.
CREATE TABLE PComponentGroup (
  PGroupID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  SaleMode int NOT NULL DEFAULT 1,
  StartDate datetime NULL,
  EndDate datetime NULL,
  PRIMARY KEY (PGroupID, SaleMode)
) ENGINE=InnoDB;

CREATE TABLE ProductComponent (
  PComponentID int NOT NULL AUTO_INCREMENT,
  PGroupID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  SaleMode int NOT NULL DEFAULT 1,
  MaterialID int NOT NULL DEFAULT 0,
  MaterialAmount decimal(18,4) NOT NULL DEFAULT 0,
  UnitSmallID int NOT NULL DEFAULT 0,
  ShowOnOrder tinyint NOT NULL DEFAULT 0,
  DataType int NOT NULL DEFAULT 0,
  Ordering int NOT NULL DEFAULT 0,
  FlexibleProductIncludePrice tinyint NOT NULL DEFAULT 0,
  FlexibleProductPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PComponentID)
) ENGINE=InnoDB;

CREATE TABLE Property (
  ID int NOT NULL,
  MultiBranch tinyint NOT NULL DEFAULT 0,
  SynTakeAwayServiceCharge tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- The shop lists read the settings row ID=1.
INSERT INTO Property (ID) VALUES (1);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PropertyTextValue varchar(255) NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
) ENGINE=InnoDB;

CREATE TABLE PromotionPriceGroup (
  PriceGroupID int NOT NULL,
  PromotionPriceName varchar(255) NOT NULL DEFAULT '',
  Activated tinyint NOT NULL DEFAULT 0,
  AmountType int NOT NULL DEFAULT 0,
  PriceToDate datetime NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (PriceGroupID)
) ENGINE=InnoDB;

-- Exactly these five columns in this order: copies insert by position.
CREATE TABLE PromotionProducts (
  PriceGroupID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  DiscountAmount decimal(18,2) NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,2) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE PromotionDiscount (
  PriceGroupID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE PromotionBonusProduct (
  PriceGroupID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE ProductGroupOverwrite (
  ProductLevelID int NOT NULL DEFAULT 0,
  ProductGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE ProductDeptOverwrite (
  ProductLevelID int NOT NULL DEFAULT 0,
  ProductGroupID int NOT NULL DEFAULT 0,
  ProductDeptID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE ProductShopOverwrite (
  ProductLevelID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0,
  ProductDeptID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  UpdateDate datetime NULL
) ENGINE=InnoDB;

CREATE TABLE MenuGroup (
  MenuGroupID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE MenuDept (
  MenuDeptID int NOT NULL DEFAULT 0,
  MenuGroupID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE MenuItem (
  ProductID int NOT NULL DEFAULT 0,
  MenuGroupID int NOT NULL DEFAULT 0,
  MenuDeptID int NOT NULL DEFAULT 0,
  ProductLevelID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;
