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

-- Area E1: members, member groups, dynamic member data, on-account payments, smart cards and service packages
CREATE TABLE Property (
  ID int NOT NULL,
  HeadOrBranch tinyint NOT NULL DEFAULT 0,
  ImportDataToCopyTable tinyint NOT NULL DEFAULT 0,
  YearSetting tinyint NOT NULL DEFAULT 0,
  SystemEditionID int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;
-- The library reads the one Property row as Rows(0).
INSERT INTO Property (ID) VALUES (1);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL,
  PropertyID int NOT NULL,
  KeyID int NOT NULL DEFAULT 0,
  PropertyValue varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
) ENGINE=InnoDB;

CREATE TABLE Staffs (
  StaffID int NOT NULL AUTO_INCREMENT,
  StaffFirstName varchar(255) NOT NULL DEFAULT '',
  StaffLastName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (StaffID)
) ENGINE=InnoDB;

CREATE TABLE Provinces (
  ProvinceID int NOT NULL,
  LangID int NOT NULL,
  ProvinceName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProvinceID, LangID)
) ENGINE=InnoDB;

CREATE TABLE MemberGroup (
  MemberGroupID int NOT NULL,
  MemberGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (MemberGroupID)
) ENGINE=InnoDB;

CREATE TABLE Members (
  MemberID int NOT NULL,
  MemberCode varchar(50) NOT NULL DEFAULT '',
  MemberGroupID int NOT NULL DEFAULT 0,
  MemberPassword varchar(255) NOT NULL DEFAULT '',
  MemberFirstName varchar(255) NOT NULL DEFAULT '',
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

CREATE TABLE UDDType (
  UDDTypeID int NOT NULL,
  UDDTypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (UDDTypeID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineDataGroup (
  UDDGID int NOT NULL,
  MemberOrStaff tinyint NOT NULL DEFAULT 1,
  UDDGName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UDDGID)
) ENGINE=InnoDB;

-- UDDTypeID: 1 text, 2 number, 3 menu, 4 checkbox, 5 date.
CREATE TABLE UserDefineData (
  UDDID int NOT NULL,
  UDDGID int NOT NULL DEFAULT 0,
  MemberOrStaff tinyint NOT NULL DEFAULT 1,
  UDDTypeID int NOT NULL DEFAULT 1,
  UDDPropID int NOT NULL DEFAULT 1,
  UDDName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UDDID)
) ENGINE=InnoDB;

CREATE TABLE UserDefineOption (
  OptionID int NOT NULL,
  UDDID int NOT NULL DEFAULT 0,
  OptionName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (OptionID)
) ENGINE=InnoDB;

-- HistoryGroupID 0 is the current value; values above 0 are history.
CREATE TABLE UserDefineValue (
  MemberStaffID int NOT NULL,
  MemberOrStaff tinyint NOT NULL DEFAULT 1,
  UDDID int NOT NULL,
  OptionID int NOT NULL DEFAULT 0,
  UDVText varchar(255) NULL,
  UDVValue decimal(18,4) NULL,
  UDVDate date NULL,
  HistoryGroupID int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  InputStaff int NOT NULL DEFAULT 0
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

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  CloseComputerID int NOT NULL DEFAULT 0,
  ReceiptYear int NOT NULL DEFAULT 0,
  ReceiptMonth int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0,
  DocType int NOT NULL DEFAULT 8,
  SaleDate date NULL,
  MemberDiscountID int NOT NULL DEFAULT 0,
  TransactionStatusID int NOT NULL DEFAULT 2,
  ReceiptTotalAmount decimal(18,4) NOT NULL DEFAULT 0,
  ReceiptSalePrice decimal(18,4) NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  OtherFoodName varchar(255) NOT NULL DEFAULT '',
  ProductSetType int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 1,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  StaffID int NOT NULL DEFAULT 0,
  StartTime datetime NULL,
  DurationTime int NOT NULL DEFAULT 0,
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

CREATE TABLE OrderStaffDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  StaffID int NOT NULL,
  StartTime datetime NULL,
  DurationTime int NOT NULL DEFAULT 0
) ENGINE=InnoDB;

-- PayTypeID 5 is on account ("credit money").
CREATE TABLE PayDetail (
  PayDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  PayTypeID int NOT NULL DEFAULT 0,
  PaidByName varchar(255) NOT NULL DEFAULT '',
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  Paid tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PayDetailID, TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE PayByCreditMoney (
  PayID int NOT NULL,
  CMTransactionID int NOT NULL DEFAULT 0,
  CMComputerID int NOT NULL DEFAULT 0,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  MemberID int NOT NULL DEFAULT 0,
  PaidStaffID int NOT NULL DEFAULT 0,
  PayAmount decimal(18,4) NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  PayDate date NULL,
  PRIMARY KEY (PayID, CMTransactionID, CMComputerID)
) ENGINE=InnoDB;

CREATE TABLE CompanyProfile (
  CompanyID int NOT NULL,
  CompanyVAT decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (CompanyID)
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
  VATType int NOT NULL DEFAULT 0,
  ProductActivate tinyint NOT NULL DEFAULT 1,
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

CREATE TABLE PackageDetail (
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  MemberID int NOT NULL DEFAULT 0,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  PackageDisplayName varchar(255) NULL,
  PackageNote varchar(255) NOT NULL DEFAULT '',
  VATType int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  ExpireDate date NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageID, ProductLevelID)
) ENGINE=InnoDB;

-- PackageStatus 0 is an unused item of the package.
CREATE TABLE PackageHistory (
  PackageID int NOT NULL,
  ProductLevelID int NOT NULL,
  PackageHistoryID int NOT NULL,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  PackageStatus int NOT NULL DEFAULT 0,
  CommissionPrice decimal(18,4) NOT NULL DEFAULT 0,
  CommissionPriceVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  PRIMARY KEY (PackageID, ProductLevelID, PackageHistoryID)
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
