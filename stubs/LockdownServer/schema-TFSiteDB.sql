-- Stand-in for the site's SQL Server: a site's catalog (TFSiteDB<n>), the tables and columns that
-- the program reads and writes. datetime columns compare as dates (collation TSQLDATE).
CREATE TABLE Users (UserID int PRIMARY KEY, HandheldUserName nvarchar(20), HandheldPassword nvarchar(13), IsActive bit, HandheldIsAdmin bit);
CREATE TABLE Entities (EntityID int PRIMARY KEY, Name nvarchar(150), SSN bigint, SSNString nvarchar(20), Location1 nvarchar(10), Location2 nvarchar(10), Location3 nvarchar(10), Location4 nvarchar(10), Birthday datetime COLLATE TSQLDATE, Gender nchar(1), PrivilegeLevel int, IsActive bit);
CREATE TABLE Accounts (AccountID INTEGER PRIMARY KEY AUTOINCREMENT, EntityID int, AccountNumber int, Balance float);
CREATE TABLE Products (ProductID int PRIMARY KEY, OrderCode int, TinyDescription nvarchar(50), GroupID int);
CREATE TABLE ProductGroups (GroupID int PRIMARY KEY, GroupCode int);
CREATE TABLE ProductUPCs (UPC nvarchar(50) PRIMARY KEY, ProductID int);
CREATE TABLE ProductPricing (PricingID int PRIMARY KEY, PriceListID int, ProductID int, ResidentPrice int, TaxRate int, IsTaxable bit, IsActive bit);
CREATE TABLE CustomerDetails (Code nvarchar(20) PRIMARY KEY, Name nvarchar(50), TaxRate int, PriceListID int);
CREATE TABLE Restrictions (RestrictionID int PRIMARY KEY, Name nvarchar(50), IsActive bit, IsPretax bit, IsAutoRemove bit, IsAutoAssign bit, IsManualAssign bit, ManualAssignDays int, PeriodType int, PricelistID int);
CREATE TABLE RestrictionRules (RestrictionRuleID int PRIMARY KEY, RestrictionID int, IsInclusive bit, Location1 nvarchar(10), Location2 nvarchar(10), Location3 nvarchar(10), Location4 nvarchar(10), Gender nchar(1), AgeMin int, AgeMax int, BalanceMin int, BalanceMax int, BalancePeriodDays int, PrivilegeLevelMin int, PrivilegeLevelMax int, Weekday int);
CREATE TABLE RestrictionLimits (RestrictionLimitID int PRIMARY KEY, RestrictionID int, LimitType int, ProductID int, ProductGroupID int, QtySingle int, AmountSingle int, QtyPeriod int, AmountPeriod int, Period int);
CREATE TABLE RestrictionAssignments (RestrictionAssignmentID int PRIMARY KEY, RestrictionID int, EntityID int);
CREATE TABLE HandheldTransactions (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, HandheldCode int, ProductID int, EntityID int, UserID int, QtySold int, QtyPaidFor int, ResidentPrice int, TaxRate int, DateSold datetime COLLATE TSQLDATE, ReceiptNumber int, IsPosted bit, HHTransactionID int);
CREATE TABLE Registry (EntryID INTEGER PRIMARY KEY AUTOINCREMENT, SiteID int, StationID int, UserID int, Name nvarchar(50), Value nvarchar(255));
