-- Tables that ClsPromotion reads and writes (MySQL / MariaDB, lower_case_table_names=1).
CREATE TABLE IF NOT EXISTS promotionpricegroup (
  PriceGroupID INT AUTO_INCREMENT PRIMARY KEY,
  TypeID INT NOT NULL DEFAULT 0,
  PromotionPriceName VARCHAR(200),
  PriceFromDate DATE NULL,
  PriceToDate DATE NULL,
  PriceFromTime DATETIME NULL,
  PriceToTime DATETIME NULL,
  WeeklyString VARCHAR(50) NULL,
  MonthlyString VARCHAR(200) NULL,
  Activated INT NOT NULL DEFAULT 0,
  Deleted INT NOT NULL DEFAULT 0,
  AllowOtherPromo INT NULL,
  AllowOtherPromoSameLV INT NULL,
  PercentDiscount INT NULL,
  DiscountAmount INT NULL,
  OverPrice INT NULL,
  AmountType INT NULL,
  NPromotionBaseOn INT NULL,
  NPromotionAmountTypeProduct INT NULL,
  DiscountFromMinPriceToMax INT NULL,
  ProductAmount INT NULL,
  PriceAmount INT NULL,
  BonusProductAmount INT NULL,
  PriceType INT NULL,
  NextReceiptCouponVoucherTypeID INT NULL,
  InputBy INT NULL,
  UpdateBy INT NULL,
  InsertDate DATETIME NULL,
  UpdateDate DATETIME NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS promotionlevels (
  PromotionLevelID INT PRIMARY KEY,
  PriceGroupID INT NOT NULL,
  PromotionLevelStart INT NULL,
  PromotionLevelEnd INT NULL,
  SubPriceGroupID INT NOT NULL,
  AppliedOnlyInCurrentLevel INT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS promotionlink (
  PriceGroupID INT NOT NULL,
  LinkID INT NOT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS promotionshoplink (
  PriceGroupID INT NOT NULL,
  ShopID INT NOT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS shoptype (
  ShopTypeID INT PRIMARY KEY,
  ShopTypeName VARCHAR(100),
  ShopTypeOrdering INT NULL,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS productlevel (
  ProductLevelID INT PRIMARY KEY,
  ProductLevelCode VARCHAR(50),
  ProductLevelName VARCHAR(200),
  ShopTypeID INT NULL,
  IsShop INT NOT NULL DEFAULT 0,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS promotiondiscountproductgroupsetting (
  SettingDiscountID INT AUTO_INCREMENT PRIMARY KEY,
  PriceGroupID INT NOT NULL,
  PromotionSettingTableID INT NOT NULL,
  ProductClassCode VARCHAR(50),
  ProductModelCode VARCHAR(50),
  ProductDeptCode VARCHAR(50),
  ProductSubDeptCode VARCHAR(50),
  ProductYear VARCHAR(50),
  ProductSeason VARCHAR(50),
  ProductSubClassCode VARCHAR(50),
  DiscountAmount INT NULL,
  DiscountPercent INT NULL,
  AmountOrPercent INT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS promotiondiscounttype (
  TypeID INT PRIMARY KEY,
  TypeName VARCHAR(100)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS membergroup (
  MemberGroupID INT PRIMARY KEY,
  MemberGroupName VARCHAR(100),
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS staffrole (
  StaffRoleID INT PRIMARY KEY,
  StaffRoleName VARCHAR(100),
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS members (
  MemberID INT PRIMARY KEY,
  MemberCode VARCHAR(50),
  MemberFirstName VARCHAR(100),
  MemberLastName VARCHAR(100),
  MemberGroupID INT NULL,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS staffs (
  StaffID INT PRIMARY KEY,
  StaffCode VARCHAR(50),
  StaffFirstName VARCHAR(100),
  StaffLastName VARCHAR(100),
  StaffRoleID INT NULL,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS voucherdetail (
  VoucherTypeID INT PRIMARY KEY,
  VoucherTypeName VARCHAR(200),
  VoucherHeader VARCHAR(50),
  VoucherHeaderLength INT NULL,
  SoldVoucher INT NULL,
  ExpireDate DATE NULL,
  ReuseCoupon INT NULL,
  TypeID INT NULL,
  Activated INT NOT NULL DEFAULT 0,
  Deleted INT NOT NULL DEFAULT 0,
  InputBy INT NULL,
  UpdateBy INT NULL,
  InsertDate DATETIME NULL,
  UpdateDate DATETIME NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS discountbutton (
  ID INT PRIMARY KEY,
  Type INT NOT NULL,
  Discount DECIMAL(18,2) NULL,
  MemberStaffCode VARCHAR(50) NULL,
  CouponTypeName VARCHAR(200) NULL,
  CouponHeader VARCHAR(200) NULL,
  ButtonName VARCHAR(200) NULL,
  ButtonOrder INT NULL,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS productsubclass (
  ProductSubClassCode VARCHAR(200) PRIMARY KEY
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS products (
  ProductID INT PRIMARY KEY,
  ProductSubClassCode VARCHAR(200) NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS productbarcode (
  ProductBarcode VARCHAR(50) PRIMARY KEY,
  ProductID INT NOT NULL
) DEFAULT CHARSET=utf8mb4;
