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

-- Area G
-- Promotions, vouchers and commissions (src/CPromotions*.vb). Columns named unqualified in joins stay unique
-- across the joined tables; positional INSERTs rely on the column order of CommReports_Temp, CommSummary and
-- CommCompensate_Temp.

CREATE TABLE PromotionGroup (
  PromotionGroupID int NOT NULL,
  PromotionGroupName varchar(255) NOT NULL DEFAULT '',
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (PromotionGroupID)
) ENGINE=InnoDB;

CREATE TABLE PromotionPriceGroup (
  PriceGroupID int NOT NULL AUTO_INCREMENT,
  PromotionGroupID int NOT NULL DEFAULT 0,
  PromotionPriceName varchar(255) NOT NULL DEFAULT '',
  PriceFromDate datetime NULL,
  PriceToDate datetime NULL,
  PriceFromTime time NULL,
  PriceToTime time NULL,
  PercentDiscount decimal(18,4) NOT NULL DEFAULT 0,
  DiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  WeeklyString varchar(50) NULL,
  MonthlyString varchar(100) NULL,
  PriceType int NOT NULL DEFAULT 0,
  Activated tinyint NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  InputBy int NOT NULL DEFAULT 0,
  UpdateBy int NOT NULL DEFAULT 0,
  InsertDate datetime NULL,
  UpdateDate datetime NULL,
  AllowOtherPromo tinyint NOT NULL DEFAULT 0,
  AllowOtherPromoSameLV tinyint NOT NULL DEFAULT 0,
  GolfPromo tinyint NOT NULL DEFAULT 0,
  CalculateVATWhenFreeBill tinyint NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  AmountType int NOT NULL DEFAULT 0,
  ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  PriceAmount decimal(18,4) NOT NULL DEFAULT 0,
  OverPrice decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductAmount decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  BonusProductDiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceGroupID)
) ENGINE=InnoDB;

CREATE TABLE PromotionDiscountType (
  TypeID int NOT NULL,
  TypeName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (TypeID)
) ENGINE=InnoDB;

CREATE TABLE PromotionDiscount (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE PromotionLink (
  PriceGroupID int NOT NULL,
  LinkID int NOT NULL
) ENGINE=InnoDB;

CREATE TABLE PromotionProducts (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  DiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE PromotionBonusProduct (
  PriceGroupID int NOT NULL,
  ProductID int NOT NULL,
  DiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
  DiscountPercent decimal(18,4) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE RewardProducts (
  RewardPointID int NOT NULL,
  ProductID int NOT NULL,
  ProductPoints decimal(18,4) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL AUTO_INCREMENT,
  ProductDeptCode varchar(50) NOT NULL DEFAULT '',
  ProductDeptName varchar(255) NOT NULL DEFAULT '',
  ProductGroupID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductDeptID)
) ENGINE=InnoDB;

CREATE TABLE Products (
  ProductID int NOT NULL AUTO_INCREMENT,
  ProductCode varchar(50) NOT NULL DEFAULT '',
  ProductName varchar(255) NOT NULL DEFAULT '',
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductSet int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductID)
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

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0,
  ReceiptMonth int NOT NULL DEFAULT 0,
  ReceiptYear int NOT NULL DEFAULT 0,
  TransactionStatusID int NOT NULL DEFAULT 0,
  SaleDate datetime NULL,
  CommStaffID int NOT NULL DEFAULT 0,
  NoCustomer int NOT NULL DEFAULT 0,
  MemberDiscountID int NOT NULL DEFAULT 0,
  TransactionName varchar(255) NOT NULL DEFAULT '',
  DocType int NOT NULL DEFAULT 0,
  CloseComputerID int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProductID int NOT NULL DEFAULT 0,
  OtherFoodName varchar(255) NOT NULL DEFAULT '',
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  VATType tinyint NOT NULL DEFAULT 0,
  ProductSetType int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 1,
  StaffID int NOT NULL DEFAULT 0,
  StartTime datetime NULL,
  DurationTime int NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
) ENGINE=InnoDB;

CREATE TABLE OrderDiscountDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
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

CREATE TABLE OrderCommissionDetail (
  OrderDetailID int NOT NULL,
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CommPrice decimal(18,4) NOT NULL DEFAULT 0,
  CommPriceVAT decimal(18,4) NOT NULL DEFAULT 0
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
  StaffCode varchar(50) NOT NULL DEFAULT '',
  StaffFirstName varchar(255) NOT NULL DEFAULT '',
  StaffLastName varchar(255) NOT NULL DEFAULT '',
  MinPerDay decimal(18,4) NOT NULL DEFAULT 0,
  Activated tinyint NOT NULL DEFAULT 1,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffID)
) ENGINE=InnoDB;

CREATE TABLE Members (
  MemberID int NOT NULL,
  MemberFirstName varchar(255) NOT NULL DEFAULT '',
  MemberLastName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (MemberID)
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

CREATE TABLE CommissionProducts (
  CommissionID int NOT NULL,
  ProductID int NOT NULL,
  CommAmount decimal(18,2) NOT NULL DEFAULT 0,
  CommPercent decimal(18,2) NOT NULL DEFAULT 0,
  AmountOrPercent tinyint NOT NULL DEFAULT 0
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

CREATE TABLE Property (
  ID int NOT NULL,
  ImportDataToCopyTable int NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- ServiceReports reads the row with ID 1.
INSERT INTO Property (ID, ImportDataToCopyTable) VALUES (1, 0);

CREATE TABLE BankName (
  BankNameID int NOT NULL,
  BankName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (BankNameID)
) ENGINE=InnoDB;
