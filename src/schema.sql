-- Tables of the back-office database that the library's jobs read and write (MariaDB / MySQL).
-- Flags are plain tinyint or int, never tinyint(1): MySql.Data reads tinyint(1) as Boolean.

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL,
  ProductLevelCode varchar(50) NOT NULL DEFAULT '',
  ProductLevelName varchar(255) NOT NULL DEFAULT '',
  IsShop tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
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

-- Area F
CREATE TABLE Property (
  ID int NOT NULL,
  YearSetting int NOT NULL DEFAULT 0,
  SystemEditionID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

CREATE TABLE ProgramProperty (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyTypeID int NOT NULL DEFAULT 0,
  PropertyName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProgramTypeID, PropertyID)
) ENGINE=InnoDB;

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL,
  PropertyValue int NOT NULL DEFAULT 0,
  PropertyTextValue varchar(255) NULL,
  PropertyDateValue datetime NULL,
  UpdateDate datetime NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
) ENGINE=InnoDB;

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

CREATE TABLE PermissionItemName (
  PermissionItemID int NOT NULL,
  LangID int NOT NULL,
  PermissionItemName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (PermissionItemID, LangID)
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

CREATE TABLE TableZone (
  ZoneID int NOT NULL,
  ZoneName varchar(255) NOT NULL DEFAULT '',
  ShopID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ZoneID)
) ENGINE=InnoDB;

CREATE TABLE TableNo (
  TableID int NOT NULL,
  ZoneID int NOT NULL DEFAULT 0,
  TableNumber int NOT NULL DEFAULT 0,
  TableName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TableID)
) ENGINE=InnoDB;

CREATE TABLE ComputerName (
  ComputerID int NOT NULL,
  ComputerName varchar(255) NOT NULL DEFAULT '',
  RegistrationNumber varchar(255) NOT NULL DEFAULT '',
  IPAddress varchar(50) NOT NULL DEFAULT '',
  PayTypeAvailable varchar(255) NOT NULL DEFAULT '',
  DiscountTypeAvailable varchar(255) NOT NULL DEFAULT '',
  PayTypeDefault int NOT NULL DEFAULT 0,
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

CREATE TABLE Language (
  LangID int NOT NULL,
  LangName varchar(100) NOT NULL DEFAULT '',
  LangFileLetter varchar(10) NULL,
  IsAvailable tinyint NOT NULL DEFAULT 1,
  PRIMARY KEY (LangID)
) ENGINE=InnoDB;

CREATE TABLE Printers (
  PrinterID int NOT NULL,
  PrinterName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PrinterID)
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

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductGroupID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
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
  HistoryGroupID int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE Members (
  MemberID int NOT NULL,
  MemberFirstName varchar(255) NOT NULL DEFAULT '',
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

CREATE TABLE MaterialGroup (
  MaterialGroupID int NOT NULL,
  MaterialGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialGroupID)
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
