' Keeps a password-protected SQL Server CE file on the handheld, creating the file and its tables
' on first use and opening it otherwise. The field arrays filled in the schema region drive three
' things: each table's SELECT, INSERT, UPDATE and DELETE command text, the adapters stored in
' _Adapters, and the empty DataSet tables that GetTableSchema builds. Sales are written as
' Transactions rows tied to the current receipt number, stamped by FinalizeTransaction, and pushed
' to the remote HandheldTransactions table by SynchronizeTransactions. UpdateTablesFromLockdown
' pulls reference tables from the remote server into a DataSet, and UpdateTables then swaps the
' local rows inside one transaction. A single optional local transaction, _Txn, is shared by the
' helpers. Instances come from two lazily created shared slots.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.IO
Imports IxroVex
Imports System.Threading
''' <summary>''' Class to facilite access to the local Pocket PC database '''</summary>
Public Class Database
  ''' <summary>
  ''' Every command in this class runs on this one connection. CreateConnection sets its string.
  ''' OpenConnection, CloseConnection, CompactDatabase and Backup open, close and reopen it, so
  ''' anything that closes it must reopen it before further queries.
  ''' </summary>
  Private _DbConnection As New SqlCeConnection
  ''' <summary>
  ''' There is one adapter per local table. CreateTableCommands fills in its four commands and
  ''' registers it in _Adapters under the table name.
  ''' </summary>
  Private _daUsers As New SqlCeDataAdapter
  Private _daEntities As New SqlCeDataAdapter
  Private _daProductGroups As New SqlCeDataAdapter
  Private _daProducts As New SqlCeDataAdapter
  Private _daProductUPCs As New SqlCeDataAdapter
  Private _daRegistry As New SqlCeDataAdapter
  Private _daRestrictionAssignments As New SqlCeDataAdapter
  Private _daRestrictionLimits As New SqlCeDataAdapter
  Private _daRestrictionRules As New SqlCeDataAdapter
  Private _daRestrictions As New SqlCeDataAdapter
  Private _daTransactions As New SqlCeDataAdapter
  ''' <summary>
  ''' SynchronizeTransactions uses this select-only adapter. CreateAllCommands gives it a query for
  ''' rows that are finalized but not yet synced, and it has no insert, update or delete command.
  ''' </summary>
  Private _daUnsyncedTransactions As New SqlCeDataAdapter
  Private _daProductPricing As New SqlCeDataAdapter
  ''' <summary>
  ''' BeginTransaction opens this transaction. SqlNonQuery, SQLScalar, DecrementTransactionQty,
  ''' AddPrinter and RemovePrinter attach it to their commands only while _TransactionInProgress is
  ''' True.
  ''' </summary>
  Private _Txn As SqlCeTransaction
  ''' <summary>
  ''' This flag flattens nesting. While it is True, further BeginTransaction calls do nothing, and
  ''' the first Commit or Rollback ends the whole unit for every caller.
  ''' </summary>
  Private _TransactionInProgress As Boolean = False
  ''' <summary>
  ''' Maps each table name to its adapter. UpdateTables walks the values to bind each adapter's
  ''' insert, update and delete commands to _Txn before writing.
  ''' </summary>
  Private _Adapters As New Hashtable
  ''' <summary>
  ''' Holds the column lists per table. Each upper bound matches the last index assigned in its
  ''' Initialize method; for example, _UserFields(4) holds five fields at indexes 0 to 4.
  ''' </summary>
  Private _UserFields(4) As Field
  Private _EntitiesFields(12) As Field
  Private _ProductGroupsFields(1) As Field
  Private _ProductsFields(5) As Field
  Private _ProductUPCsFields(1) As Field
  Private _RestrictionAssignmentsFields(2) As Field
  Private _RestrictionLimitsFields(9) As Field
  Private _RestrictionRulesFields(15) As Field
  Private _RestrictionsFields(9) As Field
  Private _TransactionsFields(9) As Field
  Private _RegistryFields(6) As Field
  Private _ProductPricingFields(5) As Field

  ''' <summary>
  ''' Holds twelve table names, placed by the index constants below. GetTableSchema accepts only
  ''' names found here, and UpdateTablesFromLockdown walks the array in index order.
  ''' </summary>
  Private _Tables(11) As String

  ''' <summary>
  ''' GetInstance and GetBackupInstance each fill their own slot once. The two factories therefore
  ''' yield at most two Database objects, and each has its own connection, adapters and transaction
  ''' flag.
  ''' </summary>
  Private Shared _Instance As Database
  Private Shared _BackupInstance As Database

  Private _DbPath As String
  ''' <summary>
  ''' This is set only after a compaction has run. As a result, OpenConnection compacts at most once
  ''' per instance before it reports the database as corrupt.
  ''' </summary>
  Private CompactionAttempted As Boolean = False

  Private _SQLPassword As String
  ''' <summary>
  ''' The thread's start routine is Reset. UpdateTables raises this thread's priority just before it
  ''' commits.
  ''' </summary>
  Private _ResetThread As New Thread(AddressOf Reset)

  ''' <summary>
  ''' These are positions in _Tables, running from 0 to 11. PRODUCTPRICING_INDEX is the highest, and
  ''' GetTableSchema uses it as its loop bound.
  ''' </summary>
  Private Const ENTITIES_INDEX As Integer = 0
  Private Const PRODUCT_GROUP_INDEX As Integer = 1
  Private Const PRODUCTS_INDEX As Integer = 2
  Private Const PRODUCT_UPCS_INDEX As Integer = 3
  Private Const REGISTRY_INDEX As Integer = 4
  Private Const RESTRICTION_ASSIGNMENTS_INDEX As Integer = 5
  Private Const RESTRICTION_LIMITS_INDEX As Integer = 6
  Private Const RESTRICTION_RULES_INDEX As Integer = 7
  Private Const RESTRICTIONS_INDEX As Integer = 8
  Private Const TRANSACTIONS_INDEX As Integer = 9
  Private Const USERS_INDEX As Integer = 10
  Private Const PRODUCTPRICING_INDEX As Integer = 11

  ''' <summary>
  ''' This is the password for the remote SQL Server logins built in GetSitesDB,
  ''' SynchronizeTransactions and ResetUnsyncedTaxRates. It is concatenated into those connection
  ''' strings as it is.
  ''' </summary>
  Public Property SQLPassword() As String
    Get
      Return _SQLPassword
    End Get
    Set(ByVal Value As String)
      _SQLPassword = Value
    End Set
  End Property

#Region "Schema Declaration"
  ''' <summary>
  ''' Like every Initialize method below, this fills its array index by index. The order of
  ''' assignment becomes the column order of the SELECT and INSERT text and the parameter order of
  ''' the commands built from the array.
  ''' </summary>
  Private Sub InitializeProductPricingFields()
    Dim fld As Field
    fld = New Field("PricingID", SqlDbType.Int, True, False, GetType(Integer))
    _ProductPricingFields(0) = fld
    fld = New Field("PriceListID", SqlDbType.Int, False, False, GetType(Integer))
    _ProductPricingFields(1) = fld
    fld = New Field("ProductID", SqlDbType.Int, False, False, GetType(Integer))
    _ProductPricingFields(2) = fld
    fld = New Field("ResidentPrice", SqlDbType.Int, False, False, GetType(Integer))
    _ProductPricingFields(3) = fld
    fld = New Field("TaxRate", SqlDbType.Int, False, False, GetType(Integer))
    _ProductPricingFields(4) = fld
    fld = New Field("IsTaxable", SqlDbType.Bit, False, False, GetType(Boolean))
    _ProductPricingFields(5) = fld
  End Sub

  Private Sub InitializeUserFields()
    Dim fld As Field
    fld = New Field("UserID", SqlDbType.Int, True, False, GetType(Integer))
    _UserFields(0) = fld
    fld = New Field("HandheldUserName", SqlDbType.NVarChar, False, False, GetType(String))
    _UserFields(1) = fld
    fld = New Field("HandheldPassword", SqlDbType.NVarChar, False, False, GetType(String))
    _UserFields(2) = fld
    fld = New Field("IsActive", SqlDbType.Bit, False, False, GetType(Boolean))
    _UserFields(3) = fld
    fld = New Field("HandheldIsAdmin", SqlDbType.Bit, False, False, GetType(Boolean))
    _UserFields(4) = fld
  End Sub

  Private Sub InitializeEntitiesFields()
    Dim fld As Field
    fld = New Field("EntityID", SqlDbType.Int, True, False, GetType(Integer))
    _EntitiesFields(0) = fld
    fld = New Field("Name", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(1) = fld
    fld = New Field("SSN", SqlDbType.BigInt, False, False, GetType(Long))
    _EntitiesFields(2) = fld
    fld = New Field("SSNString", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(3) = fld
    fld = New Field("Location1", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(4) = fld
    fld = New Field("Location2", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(5) = fld
    fld = New Field("Location3", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(6) = fld
    fld = New Field("Location4", SqlDbType.NVarChar, False, False, GetType(String))
    _EntitiesFields(7) = fld
    fld = New Field("Birthday", SqlDbType.DateTime, False, False, GetType(DateTime))
    _EntitiesFields(8) = fld
    fld = New Field("Gender", SqlDbType.NChar, False, False, GetType(String))
    _EntitiesFields(9) = fld
    fld = New Field("PrivilegeLevel", SqlDbType.Int, False, False, GetType(Integer))
    _EntitiesFields(10) = fld
    fld = New Field("Balance", SqlDbType.Int, False, False, GetType(Integer))
    _EntitiesFields(11) = fld
    fld = New Field("TotalOrders", SqlDbType.Int, False, False, GetType(Integer))
    _EntitiesFields(12) = fld
  End Sub

  Private Sub InitializeProductGroupsFields()
    Dim fld As Field
    fld = New Field("GroupID", SqlDbType.Int, True, False, GetType(Integer))
    _ProductGroupsFields(0) = fld
    fld = New Field("GroupCode", SqlDbType.Int, False, False, GetType(Integer))
    _ProductGroupsFields(1) = fld
  End Sub

  Private Sub InitializeProductsFields()
    Dim fld As Field
    fld = New Field("ProductID", SqlDbType.Int, True, False, GetType(Integer))
    _ProductsFields(0) = fld
    fld = New Field("OrderCode", SqlDbType.Int, False, False, GetType(Integer))
    _ProductsFields(1) = fld
    fld = New Field("TaxRate", SqlDbType.Int, False, False, GetType(Integer))
    _ProductsFields(2) = fld
    fld = New Field("GroupID", SqlDbType.Int, False, False, GetType(Integer))
    _ProductsFields(3) = fld
    fld = New Field("IsActive", SqlDbType.Bit, False, False, GetType(Boolean))
    _ProductsFields(4) = fld
    fld = New Field("TinyDescription", SqlDbType.NVarChar, False, False, GetType(String))
    _ProductsFields(5) = fld
  End Sub

  Private Sub InitializeProductUPCsFields()
    Dim fld As Field
    fld = New Field("UPC", SqlDbType.NVarChar, True, False, GetType(String))
    _ProductUPCsFields(0) = fld
    fld = New Field("ProductID", SqlDbType.Int, False, False, GetType(Integer))
    _ProductUPCsFields(1) = fld
  End Sub

  Private Sub InitializeRestrictionAssignmentsFields()
    Dim fld As Field
    fld = New Field("RestrictionAssignmentID", SqlDbType.Int, True, False, GetType(Integer))
    _RestrictionAssignmentsFields(0) = fld
    fld = New Field("RestrictionID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionAssignmentsFields(1) = fld
    fld = New Field("EntityID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionAssignmentsFields(2) = fld
  End Sub

  Private Sub InitializeRestrictionLimitsFields()
    Dim fld As Field
    fld = New Field("RestrictionLimitID", SqlDbType.Int, True, False, GetType(Integer))
    _RestrictionLimitsFields(0) = fld
    fld = New Field("RestrictionID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(1) = fld
    fld = New Field("LimitType", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(2) = fld
    fld = New Field("ProductID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(3) = fld
    fld = New Field("ProductGroupID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(4) = fld
    fld = New Field("QtySingle", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(5) = fld
    fld = New Field("AmountSingle", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(6) = fld
    fld = New Field("QtyPeriod", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(7) = fld
    fld = New Field("AmountPeriod", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(8) = fld
    fld = New Field("Period", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionLimitsFields(9) = fld
  End Sub

  Private Sub InitializeRestrictionRulesFields()
    Dim fld As Field
    fld = New Field("RestrictionRuleID", SqlDbType.Int, True, False, GetType(Integer))
    _RestrictionRulesFields(0) = fld
    fld = New Field("RestrictionID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(1) = fld
    fld = New Field("IsInclusive", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionRulesFields(2) = fld
    fld = New Field("Location1", SqlDbType.NVarChar, False, False, GetType(String))
    _RestrictionRulesFields(3) = fld
    fld = New Field("Location2", SqlDbType.NVarChar, False, False, GetType(String))
    _RestrictionRulesFields(4) = fld
    fld = New Field("Location3", SqlDbType.NVarChar, False, False, GetType(String))
    _RestrictionRulesFields(5) = fld
    fld = New Field("Location4", SqlDbType.NVarChar, False, False, GetType(String))
    _RestrictionRulesFields(6) = fld
    fld = New Field("Gender", SqlDbType.NChar, False, False, GetType(String))
    _RestrictionRulesFields(7) = fld
    fld = New Field("AgeMin", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(8) = fld
    fld = New Field("AgeMax", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(9) = fld
    fld = New Field("BalanceMin", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(10) = fld
    fld = New Field("BalanceMax", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(11) = fld
    fld = New Field("BalancePeriodDays", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(12) = fld
    fld = New Field("PrivilegeLevelMin", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(13) = fld
    fld = New Field("PrivilegeLevelMax", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(14) = fld
    fld = New Field("Weekday", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionRulesFields(15) = fld
  End Sub

  Private Sub InitializeRestrictionsFields()
    Dim fld As Field
    fld = New Field("RestrictionID", SqlDbType.Int, True, False, GetType(Integer))
    _RestrictionsFields(0) = fld
    fld = New Field("Name", SqlDbType.NVarChar, False, False, GetType(String))
    _RestrictionsFields(1) = fld
    fld = New Field("IsActive", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionsFields(2) = fld
    fld = New Field("IsPretax", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionsFields(3) = fld
    fld = New Field("IsAutoRemove", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionsFields(4) = fld
    fld = New Field("IsAutoAssign", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionsFields(5) = fld
    fld = New Field("IsManualAssign", SqlDbType.Bit, False, False, GetType(Boolean))
    _RestrictionsFields(6) = fld
    fld = New Field("ManualAssignDays", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionsFields(7) = fld
    fld = New Field("PeriodType", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionsFields(8) = fld
    fld = New Field("PricelistID", SqlDbType.Int, False, False, GetType(Integer))
    _RestrictionsFields(9) = fld
  End Sub

  Private Sub InitializeTransactionsFields()
    Dim fld As Field
    fld = New Field("TransactionID", SqlDbType.Int, True, False, GetType(Integer))
    _TransactionsFields(0) = fld
    fld = New Field("UserID", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(1) = fld
    fld = New Field("ProductID", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(2) = fld
    fld = New Field("EntityID", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(3) = fld
    fld = New Field("Qty", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(4) = fld
    fld = New Field("ResidentPrice", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(5) = fld
    fld = New Field("TaxRate", SqlDbType.Int, False, False, GetType(Integer))
    _TransactionsFields(6) = fld
    fld = New Field("IsSynced", SqlDbType.Bit, False, False, GetType(Boolean))
    _TransactionsFields(7) = fld
    ' DateFinalized is declared DateTime for the database, but its VB type is String. DataSet
    ' columns built by GetTableSchema therefore hold it as text.
    fld = New Field("DateFinalized", SqlDbType.DateTime, False, False, GetType(String))
    _TransactionsFields(8) = fld
    fld = New Field("ReceiptNumber", SqlDbType.Int, False, True, GetType(Integer))
    _TransactionsFields(9) = fld
  End Sub

  Private Sub InitializeRegistryFields()
    Dim fld As Field
    fld = New Field("EntryID", SqlDbType.Int, True, True, GetType(Integer))
    _RegistryFields(0) = fld
    fld = New Field("SiteID", SqlDbType.Int, False, False, GetType(Integer))
    _RegistryFields(1) = fld
    fld = New Field("StationID", SqlDbType.Int, False, False, GetType(Integer))
    _RegistryFields(2) = fld
    fld = New Field("UserID", SqlDbType.Int, False, False, GetType(Integer))
    _RegistryFields(3) = fld
    fld = New Field("Name", SqlDbType.NVarChar, False, False, GetType(String))
    _RegistryFields(4) = fld
    fld = New Field("Value", SqlDbType.NVarChar, False, False, GetType(String))
    _RegistryFields(5) = fld
    fld = New Field("CacheItem", SqlDbType.Bit, False, False, GetType(Boolean))
    _RegistryFields(6) = fld
  End Sub
#End Region

  ''' <summary>
  ''' The constructor is private, so instances come only from GetInstance and GetBackupInstance. The
  ''' connection string is set first. The field arrays must be filled before CreateAllCommands reads
  ''' them, and the table names are set before any schema call can check them.
  ''' </summary>
  Private Sub New(ByVal dbpath As String)
    _DbPath = dbpath
    CreateConnection()
    InitializeUserFields()
    InitializeEntitiesFields()
    InitializeProductGroupsFields()
    InitializeProductsFields()
    InitializeProductPricingFields()
    InitializeProductUPCsFields()
    InitializeRegistryFields()
    InitializeRestrictionAssignmentsFields()
    InitializeRestrictionLimitsFields()
    InitializeRestrictionRulesFields()
    InitializeRestrictionsFields()
    InitializeTransactionsFields()

    _Tables(ENTITIES_INDEX) = "Entities"
    _Tables(PRODUCT_GROUP_INDEX) = "ProductGroups"
    _Tables(PRODUCTS_INDEX) = "Products"
    _Tables(PRODUCTPRICING_INDEX) = "ProductPricing"
    _Tables(PRODUCT_UPCS_INDEX) = "ProductUPCs"
    _Tables(REGISTRY_INDEX) = "Registry"
    _Tables(RESTRICTION_ASSIGNMENTS_INDEX) = "RestrictionAssignments"
    _Tables(RESTRICTION_LIMITS_INDEX) = "RestrictionLimits"
    _Tables(RESTRICTION_RULES_INDEX) = "RestrictionRules"
    _Tables(RESTRICTIONS_INDEX) = "Restrictions"
    _Tables(TRANSACTIONS_INDEX) = "Transactions"
    _Tables(USERS_INDEX) = "Users"

    ' A missing file is created, opened and given its tables; CreateTables needs the open
    ' connection because it runs through SqlNonQuery. An existing file is only opened, and its
    ' tables are assumed to exist.
    If Not File.Exists(_DbPath) Then
      CreateDB()
      OpenConnection()
      CreateTables()
    Else
      OpenConnection()
    End If

    CreateAllCommands()
  End Sub

  ''' <summary>
  ''' Returns the shared instance, creating it on the first call. dbpath is used only on that call,
  ''' so a later call with another path still returns the first database.
  ''' </summary>
  Public Shared Function GetInstance(ByVal dbpath As String) As Database
    If _Instance Is Nothing Then
      _Instance = New Database(dbpath)
      Return _Instance
    Else
      Return _Instance
    End If
  End Function

  ''' <summary>
  ''' Uses the same lazy pattern as GetInstance but a separate slot. The backup database therefore
  ''' never shares a connection or a transaction with the main one.
  ''' </summary>
  Public Shared Function GetBackupInstance(ByVal dbpath As String) As Database
    If _BackupInstance Is Nothing Then
      _BackupInstance = New Database(dbpath)
      Return _BackupInstance
    Else
      Return _BackupInstance
    End If
  End Function

  ''' <summary>''' Creates an empty Pocket PC database at the database path if db does not exist '''</summary>
  Public Sub CreateDB()
    ' A file that already exists is left untouched, so this can be called without checking first.
    If Not File.Exists(_DbPath) Then
      Try
        Dim eng As New SqlCeEngine
        eng.LocalConnectionString = "Data Source=" & _DbPath & ";pwd=YOUR_DB_PASSWORD"
        eng.CreateDatabase()
      Catch ex As SqlServerCe.SqlCeException
        ' Rewraps the engine error as a plain Exception. The text carries the first error's
        ' message and the HResult formatted as hexadecimal; the original exception is not kept as
        ' the inner exception.
        Throw New Exception("Unable to create database. Reason: " & ex.Errors.Item(0).Message & " Error Code " & ex.HResult.ToString("X"))
      Finally

      End Try
    End If
  End Sub

  ''' <summary>''' Creates the tables for the handheld (Users, Entities, Products, Registry, Restrictions, Transactions and related tables) '''</summary>
  Public Sub CreateTables()
    Try
      ' Each statement runs through SqlNonQuery, so it joins an open transaction if there is one.
      ' The first failure stops the sequence and is rethrown, and tables created before it remain.
      SqlNonQuery("CREATE TABLE users ( UserID integer not null PRIMARY KEY,HandheldUserName nvarchar(20) not null,HandheldPassword nvarchar(13) not null,IsActive bit, HandheldIsAdmin bit)")
      SqlNonQuery("CREATE TABLE Entities (EntityID integer not null PRIMARY KEY,Name nvarchar(150),SSN bigint,SSNString nvarchar(20),Location1 nvarchar(10),Location2 nvarchar(10),Location3 nvarchar(10),Location4 nvarchar(10),Birthday datetime,Gender nchar(1),PrivilegeLevel integer,Balance integer)")
      SqlNonQuery("CREATE TABLE ProductGroups (GroupID integer not null PRIMARY KEY, GroupCode int)")
      SqlNonQuery("CREATE TABLE Products (ProductID integer not null PRIMARY KEY,OrderCode integer,SalePrice integer,TaxRate integer,GroupID integer,IsActive bit, TinyDescription nvarchar(50))")
      SqlNonQuery("CREATE TABLE ProductUPCs (UPC nvarchar(50) not null PRIMARY KEY, ProductID integer )")
      SqlNonQuery("CREATE TABLE Registry (EntryID integer IDENTITY(1,1) PRIMARY KEY,SiteID integer,StationID integer,UserID integer,Name nvarchar(50),Value nvarchar(255),CacheItem bit)")
      SqlNonQuery("CREATE TABLE Restrictions (RestrictionID integer not null PRIMARY KEY,Name nvarchar(50),IsActive bit,IsPretax bit,IsAutoRemove bit,IsAutoAssign bit,IsManualAssign bit,ManualAssignDays integer,PeriodType integer)")
      SqlNonQuery("CREATE TABLE RestrictionLimits (RestrictionLimitID integer not null PRIMARY KEY,RestrictionID integer,LimitType integer,ProductID integer,ProductGroupID integer,QtySingle integer,AmountSingle integer,QtyPeriod integer,AmountPeriod integer, Period integer)")
      SqlNonQuery("CREATE TABLE RestrictionRules (RestrictionRuleID integer not null PRIMARY KEY,RestrictionID integer,IsInclusive bit,Location1 nvarchar(10),Location2 nvarchar(10),Location3 nvarchar(10),Location4 nvarchar(10),Gender nchar(1),AgeMin integer,AgeMax integer,BalanceMin integer,BalanceMax integer,BalancePeriodDays integer,PrivilegeLevelMin integer,PrivilegeLevelMax integer, Weekday integer)")
      SqlNonQuery("CREATE TABLE RestrictionAssignments (RestrictionAssignmentID integer not null PRIMARY KEY,RestrictionID integer,EntityID integer)")
      SqlNonQuery("CREATE TABLE Transactions (TransactionID integer PRIMARY KEY,UserID integer,ProductID integer,EntityID integer,Qty integer,ResidentPrice integer,TaxRate integer,IsSynced bit,DateFinalized datetime,ReceiptNumber integer )")
      ' With no Db, both registry counters start at 1. Otherwise their current values are read
      ' through a Registry built on Db and written into this database, so numbering carries on
      ' from there.
      If (Db Is Nothing) Then
        Dim tempregistry As New Registry(Me, 0, 0, 0)
        tempregistry.SaveSettingDB("CurrentReceiptNumber", 1, 0, 0, 0, True, True, Me, False, "")
        tempregistry.SaveSettingDB("TransactionID", 1, 0, 0, 0, True, True, Me, False, "")
      Else
        Dim tempregistry As New Registry(Me, 0, 0, 0)
        Dim dbregistry As New Registry(Db, 0, 0, 0)

        tempregistry.SaveSettingDB("CurrentReceiptnumber", dbregistry.GetSettingDB("CurrentReceiptNumber", "", Db, True), 0, 0, 0, True, True, Me, True, "")
        tempregistry.SaveSettingDB("TransactionID", dbregistry.GetSettingDB("TransactionID", "", Db, True), 0, 0, 0, True, True, Me, True, "")
      End If
    Catch e As SqlCeException
      Throw e
    End Try
  End Sub

  ''' <summary>
  ''' Executes a query and returns the first column of the first row
  ''' </summary>
  ''' <param name="sql">the query to execute</param>
  ''' <returns></returns>
  Public Function SQLScalar(ByVal sql As String) As Object
    ' Runs on the shared connection and joins the open transaction. It returns the first column of
    ' the first row, or Nothing when the query returns no row, which callers turn into 0 with
    ' CInt.
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = _DbConnection
    cmd.CommandText = sql
    If _TransactionInProgress Then cmd.Transaction = _Txn
    Return cmd.ExecuteScalar
  End Function

  ''' <summary>
  ''' Builds adapters for the twelve tables without any WHERE filter, then sets up the
  ''' unsynced-transactions query. Calling it again replaces the entries in _Adapters.
  ''' </summary>
  Public Sub CreateAllCommands()
    CreateTableCommands("Users")
    CreateTableCommands("Entities")
    CreateTableCommands("ProductGroups")
    CreateTableCommands("Products")
    CreateTableCommands("ProductUPCs")
    CreateTableCommands("Registry")
    CreateTableCommands("RestrictionAssignments")
    CreateTableCommands("RestrictionLimits")
    CreateTableCommands("RestrictionRules")
    CreateTableCommands("Restrictions")
    CreateTableCommands("Transactions")
    CreateTableCommands("ProductPricing")
    Dim cmd As New SqlCeCommand
    _daUnsyncedTransactions.SelectCommand = cmd
    _daUnsyncedTransactions.SelectCommand.CommandText = "SELECT * from Transactions WHERE IsSynced = 0 AND DateFinalized IS NOT NULL"
    _daUnsyncedTransactions.SelectCommand.CommandType = CommandType.Text
    _daUnsyncedTransactions.SelectCommand.Connection = _DbConnection
  End Sub

  ''' <summary>
  ''' Creates Insert/delete/update commands for databases.
  ''' </summary>
  ''' <param name="Table">Table name</param>
  ''' <param name="SelectWhereClause">The where clause or modifier for the database.</param>
  ''' <remarks></remarks>
  Public Sub CreateTableCommands(ByVal Table As String, Optional ByVal SelectWhereClause As String = "")
    ' Picks the field array and adapter for the named table. A name not listed leaves UsedFields
    ' Nothing and the For Each below throws, so Table must exactly match one of these names.
    Dim da As SqlCeDataAdapter
    Dim fld As Field
    Dim selectCmd As New SqlCeCommand
    selectCmd.CommandType = CommandType.Text
    selectCmd.Connection = _DbConnection
    Dim fields As String
    fields = ""
    Dim UsedFields() As Field
    Select Case Table
      Case "Users"
        UsedFields = _UserFields
        da = _daUsers
      Case "Entities"
        UsedFields = _EntitiesFields
        da = _daEntities
      Case "ProductGroups"
        UsedFields = _ProductGroupsFields
        da = _daProductGroups
      Case "Products"
        UsedFields = _ProductsFields
        da = _daProducts
      Case "ProductUPCs"
        UsedFields = _ProductUPCsFields
        da = _daProductUPCs
      Case "RestrictionAssignments"
        UsedFields = _RestrictionAssignmentsFields
        da = _daRestrictionAssignments
      Case "RestrictionLimits"
        UsedFields = _RestrictionLimitsFields
        da = _daRestrictionLimits
      Case "RestrictionRules"
        UsedFields = _RestrictionRulesFields
        da = _daRestrictionRules
      Case "Restrictions"
        UsedFields = _RestrictionsFields
        da = _daRestrictions
      Case "Transactions"
        UsedFields = _TransactionsFields
        da = _daTransactions
      Case "ProductPricing"
        UsedFields = _ProductPricingFields
        da = _daProductPricing
      Case "Registry"
        UsedFields = _RegistryFields
        da = _daRegistry
    End Select

    For Each fld In UsedFields
      ' A comma is added only once fields already holds a name, and every field name is longer
      ' than one character. For Users this gives "UserID, HandheldUserName, HandheldPassword,
      ' IsActive, HandheldIsAdmin".
      If fields.Length > 1 Then
        fields &= ", "
      End If
      fields &= fld.FieldName
    Next
    ' SelectWhereClause is appended verbatim after the table name and a space, so a caller must
    ' include the WHERE keyword itself.
    selectCmd.CommandText = "SELECT " + fields + " FROM " + Table + " " + SelectWhereClause
    da.SelectCommand = selectCmd
    da.InsertCommand = CreateInsertCommand(Table, UsedFields)
    da.UpdateCommand = CreateUpdateCommand(Table, UsedFields)
    da.DeleteCommand = CreateDeleteCommand(Table, UsedFields)
    ' Mapping the default source name "Table" to the real table name makes Fill(ds) create or fill
    ' a DataTable with that name. This is what lets FillAllTables place every table side by side
    ' in one DataSet.
    da.TableMappings.Clear()
    da.TableMappings.Add("Table", Table)
    ' The old entry is removed first because Hashtable.Add throws on a duplicate key. This allows
    ' CreateTableCommands to run again for the same table.
    If _Adapters.Contains(Table) Then
      _Adapters.Remove(Table)
    End If
    _Adapters.Add(Table, da)
  End Sub

  ''' <summary>''' Updates the local database with the transactions done from last sync with Lockdown '''</summary>
  ''' <remarks>if all tables are updated from websync then Transactions should remain.  Must wait for balance to be out of unsynced records</remarks>
  Private Sub UpdateTables(ByRef ds As DataSet)
    ' If a transaction is already open, BeginTransaction does nothing, and the commit below then
    ' ends the caller's transaction as well.
    BeginTransaction()
    Dim da As SqlCeDataAdapter
    ' The adapter commands were built with no transaction. Each one is bound to _Txn here so that
    ' the inserts run inside the same unit as the DELETE statements sent through SqlNonQuery.
    For Each da In _Adapters.Values
      da.UpdateCommand.Transaction = _Txn
      da.DeleteCommand.Transaction = _Txn
      da.InsertCommand.Transaction = _Txn
    Next
    Try
      Dim table As DataTable
      ' Each supported table first loses every row with a positive key, then its adapter inserts
      ' the DataSet rows. Those rows are all in the Added state because UpdateTablesFromLockdown
      ' built them with NewRow and Rows.Add. Tables named Registry or Transactions match no case,
      ' so local settings and sales are left alone.
      For Each table In ds.Tables
        Select Case table.TableName
          Case "Users"
            SqlNonQuery("DELETE FROM users WHERE UserId > 0")
            _daUsers.Update(table)
          Case "Entities"
            SqlNonQuery("DELETE FROM entities WHERE EntityID > 0")
            _daEntities.Update(table)
          Case "ProductGroups"
            SqlNonQuery("DELETE FROM ProductGroups WHERE GroupID > 0")
            _daProductGroups.Update(table)
          Case "Products"
            SqlNonQuery("DELETE FROM Products WHERE ProductID > 0")
            _daProducts.Update(table)
          Case "ProductPricing"

            SqlNonQuery("DELETE FROM ProductPricing Where PricingID > 0")
            _daProductPricing.Update(table)
          Case "ProductUPCs"
            ' ProductUPCs is cleared by ProductID, not by its UPC key. Only UPC rows that point at
            ' a positive ProductID are removed before the reload.
            SqlNonQuery("DELETE FROM ProductUPCs WHERE ProductID > 0")
            _daProductUPCs.Update(table)
          Case "RestrictionAssignments"
            SqlNonQuery("DELETE FROM RestrictionAssignments WHERE RestrictionAssignmentID > 0")
            _daRestrictionAssignments.Update(table)
          Case "RestrictionLimits"
            SqlNonQuery("Delete FROM RestrictionLimits WHERE RestrictionLimitID > 0")
            _daRestrictionLimits.Update(table)
          Case "RestrictionRules"
            SqlNonQuery("DELETE FROM RestrictionRules WHERE RestrictionRuleID > 0")
            _daRestrictionRules.Update(table)
          Case "Restrictions"
            SqlNonQuery("DELETE FROM Restrictions WHERE RestrictionID > 0")
            _daRestrictions.Update(table)
        End Select
      Next
      _ResetThread.Priority = ThreadPriority.Highest
      CommitTransaction()
    Catch e As SqlCeException
      RollbackTransaction()
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Adds the appropiate information to the transaction table
  ''' </summary>
  ''' <param name="ProductId"></param>
  ''' <param name="EntityId"></param>
  ''' <param name="Price"></param>
  ''' <param name="TaxRate"></param>
  ''' <remarks></remarks>
  Public Sub AddTransaction(ByVal ProductID As Integer, ByVal EntityID As Integer, ByVal Price As Integer, ByVal TaxRate As Integer)
    ' TransactionID and UserID come from Globals, and the receipt number from Globals.Options. Qty
    ' is fixed at 1 and IsSynced at 0. DateFinalized is left out, so it stays NULL and the row
    ' belongs to the open receipt until FinalizeTransaction stamps it.
    Me.SqlNonQuery("INSERT INTO Transactions (TransactionID, UserID, ProductID, EntityID, Qty, ResidentPrice, TaxRate, IsSynced, ReceiptNumber) VALUES (" & CStr(Globals.TransactionID) & ", " & CStr(Globals.UserID) & ", " & ProductID & ", " & EntityID & ", 1, " & Price & ", " & TaxRate & ", 0, " & Globals.Options.CurrentReceiptNumber & ")")
    ' The counter advances only when this object is Db. The same call made on another Database
    ' instance writes the same TransactionID without using up a new one.
    If Me Is Db Then
      TransactionID = TransactionID + 1
    End If


  End Sub

  ''' <summary>
  ''' Increments the tranaction Qty
  ''' </summary>
  ''' <param name="ProductId"></param>
  ''' <param name="EntityId"></param>
  ''' <param name="Price"></param>
  ''' <param name="TaxRate"></param>
  ''' <param name="Qty"></param>
  ''' <remarks></remarks>
  Public Sub IncrementTransactionQty(ByVal ProductID As Integer, ByVal EntityID As Integer, ByVal Price As Integer, ByVal TaxRate As Integer, ByVal Qty As Integer)
    ' Inserts a new open row carrying the given Qty rather than changing an existing row. The ID,
    ' user and receipt come from the same shared values AddTransaction uses.
    Dim strbSQLTxn As New StringBuilder
    strbSQLTxn.Append("INSERT INTO Transactions (TransactionID, UserID, ProductID, EntityID, Qty, ResidentPrice, TaxRate, IsSynced, ReceiptNumber) VALUES (")
    strbSQLTxn.Append(TransactionID)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(UserID)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(ProductID)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(EntityID)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(Qty)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(Price)
    strbSQLTxn.Append(", ")
    strbSQLTxn.Append(TaxRate)
    strbSQLTxn.Append(", 0, ")
    strbSQLTxn.Append(Options.CurrentReceiptNumber)
    strbSQLTxn.Append(")")
    SqlNonQuery(strbSQLTxn.ToString)
    If Me Is Db Then
      TransactionID = TransactionID + 1
    End If
  End Sub

  ''' <summary>
  ''' Decrement the transaction quantity
  ''' </summary>
  ''' <param name="ProductId"></param>
  ''' <param name="EntityId"></param>
  ''' <remarks></remarks>
  Public Sub DecrementTransactionQty(ByVal ProductID As Integer, ByVal EntityID As Integer, ByVal Qty As Integer)
    ' Finds an open row for this product, entity and current receipt and reads its Qty. It deletes
    ' the row when the decrement uses up the quantity and subtracts otherwise. For example, a
    ' stored Qty of 3 with Qty 1 leaves 2, while Qty 3 deletes the row.
    Dim purchaseQty As Integer
    Dim sqlQuery As String

    ' ExecuteScalar returns the first matching row only; that row alone is changed.
    sqlQuery = "SELECT TransactionID FROM Transactions WHERE ProductID = " & ProductID & " AND EntityID = " & EntityID & " AND ReceiptNumber = " & Options.CurrentReceiptNumber & " AND DateFinalized IS NULL"
    Dim cmd As New SqlCeCommand("SELECT Qty FROM Transactions WHERE TransactionID = @TransactionID", _DbConnection)
    ' When no open row matches, SQLScalar yields Nothing and CInt turns it into 0. Every following
    ' command in this method then targets TransactionID 0.
    cmd.Parameters.Add(New SqlCeParameter("@TransactionID", CInt(SQLScalar(sqlQuery))))
    If _TransactionInProgress Then cmd.Transaction = _Txn
    purchaseQty = CInt(cmd.ExecuteScalar())

    If (purchaseQty - Qty = 0) Then
      ' The same command object is reused, so @TransactionID stays bound. The IsSynced = 0
      ' condition means a row already sent to the server is never deleted or changed here.
      cmd.CommandText = "DELETE FROM Transactions WHERE TransactionID = @TransactionID AND IsSynced = 0"
      cmd.ExecuteNonQuery()

    Else
      cmd.CommandText = "UPDATE Transactions SET qty = qty - @Qty WHERE TransactionID = @TransactionID AND IsSynced = 0"
      ' @Qty is added only on this branch because the DELETE text has no such placeholder.
      cmd.Parameters.Add(New SqlCeParameter("@Qty", Qty))
      cmd.ExecuteNonQuery()
    End If
  End Sub

  ''' <summary>
  ''' Finalize the transaction to be submitted to the server
  ''' </summary>
  ''' <param name="DateTime"></param>
  ''' <remarks></remarks>
  Public Sub FinalizeTransaction(ByVal [DateTime] As DateTime)
    ' Stamps every open row with the same time, whatever its receipt or entity. CStr formats the
    ' date using the device's current culture settings.
    Dim sql As String = "UPDATE Transactions SET DateFinalized = '" & CStr([DateTime]) & "' WHERE DateFinalized IS NULL"
    ' The receipt number advances only when at least one row was stamped and this object is Db.
    ' For example, three open rows on receipt 7 return 3, so the next sale uses receipt 8; with no
    ' open rows the receipt stays at 7.
    If SqlNonQuery(sql) > 0 And Me Is Db Then
      Options.CurrentReceiptNumber += 1
    End If
  End Sub

  ''' <summary>''' Method for setting a dataset equal to the current database '''</summary>
  ''' <param name="ds"></param>
  Public Sub FillAllTables(ByRef ds As DataSet)
    ' Each Fill goes through its adapter's table mapping, so ds ends up with one DataTable per
    ' local table, named after it. Tables already present in ds receive added rows, matched by
    ' primary key where the schema defines one.
    _daUsers.Fill(ds)
    _daEntities.Fill(ds)
    _daProductGroups.Fill(ds)
    _daProducts.Fill(ds)
    _daProductPricing.Fill(ds)
    _daProductUPCs.Fill(ds)
    _daRegistry.Fill(ds)
    _daRestrictionAssignments.Fill(ds)
    _daRestrictionLimits.Fill(ds)
    _daRestrictionRules.Fill(ds)
    _daRestrictions.Fill(ds)
    _daTransactions.Fill(ds)
  End Sub

  ''' <summary>''' Sets a dataset equal to the current database for all tables dealing with restrictions '''</summary>
  ''' <param name="ds"></param>
  Public Sub FillRestrictions(ByRef ds As DataSet)
    ' Fills only the four restriction tables; any other tables in ds are left as they are.
    _daRestrictionAssignments.Fill(ds)
    _daRestrictionLimits.Fill(ds)
    _daRestrictionRules.Fill(ds)
    _daRestrictions.Fill(ds)
  End Sub

  ''' <summary>''' Sets a dataset equal to the current database for users only '''</summary>
  ''' <param name="ds"></param>
  Public Function FillUsers(ByRef ds As DataSet) As Integer
    ' Returns the number of rows Fill added or refreshed in the Users table.
    Return _daUsers.Fill(ds)
  End Function

  ''' <summary>
  ''' Most write paths in this class go through this helper. It joins the open transaction and
  ''' returns the affected row count, which FinalizeTransaction uses to decide whether to advance
  ''' the receipt number.
  ''' </summary>
  Public Function SqlNonQuery(ByVal strSQL As String) As Integer
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.CommandText = strSQL
    cmd.Connection = _DbConnection
    If _TransactionInProgress Then cmd.Transaction = _Txn
    Return cmd.ExecuteNonQuery()
  End Function

  ''' <summary>
  ''' Returns an open reader on the shared connection, and the caller is responsible for closing it.
  ''' It does not attach _Txn to its command.
  ''' </summary>
  Public Function GetReader(ByVal strSQL As String) As SqlCeDataReader
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.CommandText = strSQL
    cmd.Connection = _DbConnection
    Return cmd.ExecuteReader
  End Function

  Public Sub CreateConnection()
    ' Only sets the string; the connection is opened by OpenConnection. CreateDB and
    ' CompactDatabase build the same form of string for their SqlCeEngine.
    _DbConnection.ConnectionString = "Data Source=" & _DbPath & ";pwd=YOUR_DB_PASSWORD"
  End Sub

  ''' <summary>''' Tests if you can open a Pocket PC connection and opens it if able '''</summary>
  Public Sub OpenConnection()
    ' A SqlCeException with native error 25017 leads to one compaction attempt, and
    ' CompactDatabase then reopens the connection itself. If that error returns after a
    ' compaction, the caller gets a plain exception asking for support. Any other SqlCeException
    ' is rethrown.
    Try
      _DbConnection.Open()
    Catch ex As SqlCeException
      If ex.NativeError = 25017 Then
        If Not (CompactionAttempted) Then
          CompactDatabase()
        Else
          Throw New Exception("CONTACT TECH SUPPORT" + vbCrLf + "CORRUPT DATABASE")
        End If
      Else : Throw ex
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Allows you to close the local database connection
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CloseConnection()
    _DbConnection.Close()
  End Sub

  ''' <summary>''' Tests if an instance of the database connection is open '''</summary>
  Public Function TestConnection() As Boolean
    If _DbConnection.State = ConnectionState.Open Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>''' Creates SQL Update Command strings for local database connection '''</summary>
  Private Function CreateUpdateCommand(ByVal TableName As String, ByVal TableFields() As Field) As SqlCeCommand
    ' Builds "UPDATE T SET a=?, b=? WHERE pk=?". It adds one _New parameter per non-auto-increment
    ' field, bound to the row's current value, then a matching set of _Orig parameters bound to
    ' the original value. The WHERE placeholder follows every SET placeholder, so in positional
    ' order it meets the first _Orig parameter.
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = _DbConnection
    Dim fld As Field
    Dim param As SqlCeParameter
    Dim cmdFields As String = ""
    Dim cmdWhere As String = ""
    Dim pri As String
    Dim cmdParams As SqlCeParameterCollection = cmd.Parameters
    For Each fld In TableFields
      If Not fld.IsAutoIncrement Then
        If cmdFields.Length > 1 Then
          cmdFields &= ", "
        End If
        cmdFields &= fld.FieldName & "=?"
        cmdParams.Add(fld.FieldName + "_New", fld.Type, 0, fld.FieldName)
      End If
      ' If more than one field were marked as primary key, pri would keep the last one found.
      If fld.IsPrimaryKey Then pri = fld.FieldName
    Next
    For Each fld In TableFields
      If Not fld.IsAutoIncrement Then
        param = cmdParams.Add(fld.FieldName + "_Orig", fld.Type, 0, fld.FieldName)
        param.SourceVersion = DataRowVersion.Original
        cmdWhere &= param.ParameterName & " "
      End If
    Next
    cmd.CommandText = "UPDATE " & TableName & " SET " & cmdFields & " WHERE " & pri & "=?"
    Return cmd
  End Function
  ''' <summary>''' Creates an Insert String Appropriate for Local SQL database information '''</summary>
  Private Function CreateInsertCommand(ByVal TableName As String, ByVal TableFields() As Field) As SqlCeCommand
    Dim fld As Field
    Dim cmdFields As String = ""
    Dim cmdValues As String = ""
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = _DbConnection
    Dim param As SqlCeParameter
    Dim cmdParams As SqlCeParameterCollection = cmd.Parameters
    For Each fld In TableFields
      If Not fld.IsAutoIncrement Then
        If cmdFields.Length > 1 Then
          cmdFields &= ", "
          cmdValues &= ", "
        End If
        cmdFields &= fld.FieldName
        cmdValues &= "?"
        param = cmdParams.Add(fld.FieldName, fld.Type, 0, fld.FieldName)
      End If
    Next
    cmd.CommandText = "INSERT INTO " & TableName & " (" & cmdFields & ") VALUES (" & cmdValues & ")"
    Return cmd
  End Function

  ''' <summary>''' Creates delete commands for the local databases to propagate throughout the databases '''</summary>
  Private Function CreateDeleteCommand(ByVal TableName As String, ByVal TableFields() As Field) As SqlCeCommand
    Dim fld As Field
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = _DbConnection
    Dim param As SqlCeParameter
    Dim cmdParams As SqlCeParameterCollection = cmd.Parameters
    Dim pri As String
    For Each fld In TableFields
      param = cmdParams.Add(fld.FieldName, fld.Type, 0, fld.FieldName)
      param.SourceVersion = DataRowVersion.Original
      If fld.IsPrimaryKey Then pri = fld.FieldName
    Next
    cmd.CommandText = "DELETE FROM " & TableName & " WHERE " & pri & "=?"
    Return cmd
  End Function

  ''' <summary>''' Queries the local database and returns the appropiate table structure '''</summary>
  ''' <param name="ds"></param>
  Public Sub GetDataSetSchema(ByRef ds As DataSet)
    ' Adds an empty DataTable with typed columns and keys for each of the twelve tables. Calling
    ' it on a DataSet that already holds one of these tables throws, because Tables.Add rejects a
    ' duplicate name.
    GetUserSchema(ds)
    GetTableSchema(ds, _Tables(ENTITIES_INDEX), _EntitiesFields)
    GetTableSchema(ds, _Tables(PRODUCT_GROUP_INDEX), _ProductGroupsFields)
    GetTableSchema(ds, _Tables(PRODUCT_UPCS_INDEX), _ProductUPCsFields)
    GetTableSchema(ds, _Tables(PRODUCTS_INDEX), _ProductsFields)
    GetTableSchema(ds, _Tables(PRODUCTPRICING_INDEX), _ProductPricingFields)
    GetTableSchema(ds, _Tables(REGISTRY_INDEX), _RegistryFields)
    GetTableSchema(ds, _Tables(RESTRICTION_ASSIGNMENTS_INDEX), _RestrictionAssignmentsFields)
    GetTableSchema(ds, _Tables(RESTRICTION_LIMITS_INDEX), _RestrictionLimitsFields)
    GetTableSchema(ds, _Tables(RESTRICTION_RULES_INDEX), _RestrictionRulesFields)
    GetTableSchema(ds, _Tables(RESTRICTIONS_INDEX), _RestrictionsFields)
    GetTableSchema(ds, _Tables(TRANSACTIONS_INDEX), _TransactionsFields)
  End Sub

  ''' <summary>''' Queries the local database and returns the appropiate table structure only for Users '''</summary>
  ''' <param name="ds"></param>
  Public Sub GetUserSchema(ByRef ds As DataSet)
    GetTableSchema(ds, _Tables(USERS_INDEX), _UserFields)
  End Sub

  ''' <summary>
  ''' Gets the transaction schema from the Transactions 
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <remarks></remarks>
  Public Sub GetTransactionSchema(ByRef ds As DataSet)
    GetTableSchema(ds, _Tables(TRANSACTIONS_INDEX), _TransactionsFields)
  End Sub

  ''' <summary>
  ''' Creates the table structure to be used when querying the Database
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="Table"></param>
  ''' <param name="TableFields"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetTableSchema(ByRef ds As DataSet, ByVal Table As String, ByVal TableFields() As Field) As Boolean
    Dim fld As Field
    Dim i As Integer
    Dim pricount As Integer
    Dim GoodTable As Boolean = False

    ' Table must be one of the names in _Tables. Any other name adds nothing and the function
    ' returns False.
    For i = 0 To PRODUCTPRICING_INDEX
      If _Tables(i) = Table Then GoodTable = True
    Next
    ' Holds the key columns in the order they are found. PrimaryKey is reassigned after each key
    ' field, so it always reflects the keys seen so far.
    Dim PKCols(PRODUCTPRICING_INDEX - 1) As DataColumn
    pricount = 0
    If GoodTable Then
      ds.Tables.Add(Table)
      For Each fld In TableFields
        ds.Tables.Item(Table).Columns.Add(fld.FieldName, fld.VbType)
        If fld.IsPrimaryKey Then
          PKCols(pricount) = ds.Tables.Item(Table).Columns.Item(fld.FieldName)
          ds.Tables.Item(Table).PrimaryKey = PKCols
          pricount += 1
        End If
        ' A negative seed and step give locally added rows keys of -1, -2, -3 and so on. These can
        ' never equal the positive keys that UpdateTables deletes and reloads.
        If fld.IsAutoIncrement Then
          ds.Tables.Item(Table).Columns.Item(fld.FieldName).AutoIncrement = True
          ds.Tables.Item(Table).Columns.Item(fld.FieldName).AutoIncrementSeed = -1
          ds.Tables.Item(Table).Columns.Item(fld.FieldName).AutoIncrementStep = -1
        End If
      Next
    End If
    Return GoodTable
  End Function

  ''' <summary>
  ''' Allows connection to the LockdownSQL server
  ''' </summary>
  ''' <returns>RemoteDatabase (SQL Server Database)</returns>
  ''' <remarks></remarks>
  Public Function GetSitesDB() As RemoteDatabase
    ' The connection string targets the TFSites catalog on the pridelor instance of SQLServerName,
    ' using _SQLPassword. The returned database is already open, and the caller must close it.
    Dim SitesDB As RemoteDatabase
    SitesDB = New RemoteDatabase("packet size=4096;user id=sa;data source=""" + Options.SQLServerName + "\pridelor"";persist security info=False;initial catalog=TFSites;User ID=sa;Password=" + _SQLPassword + ";")
    SitesDB.OpenConnection()
    Return SitesDB
  End Function


  ''' <summary>''' Update procedure that triggers a sync to lockdown '''</summary>
  Public Sub UpdateTablesFromLockdown()
    ' Pulls reference data from the remote server into a DataSet shaped by GetDataSetSchema, then
    ' passes it to UpdateTables, which replaces local rows in one transaction. Afterwards it
    ' copies several remote registry values into Options. LastSync is recorded only if nothing
    ' threw.
    Dim reader As SqlClient.SqlDataReader
    Dim FieldArray() As Field
    Dim ds As New DataSet
    Dim FirstTable As Boolean = False
    Dim row As DataRow
    Dim sql As String
    RemoteDB.OpenConnection()
    Try
      GetDataSetSchema(ds)

      ' this first big chunk of code copies all the tables except orders into our dataset
      For Each table As String In _Tables
        ' Tables with no case here set FirstTable and are skipped: Entities, Products, Registry
        ' and Transactions. Entities and Products are loaded by dedicated queries further down,
        ' while Registry and Transactions stay empty in the DataSet. FirstTable is cleared again
        ' immediately, so each flag covers only one table.
        Select Case table
          Case "Users"
            FieldArray = _UserFields
          Case "ProductGroups"
            FieldArray = _ProductGroupsFields
          Case "ProductPricing"
            FieldArray = _ProductPricingFields
          Case "ProductUPCs"
            FieldArray = _ProductUPCsFields
          Case "RestrictionAssignments"
            FieldArray = _RestrictionAssignmentsFields
          Case "RestrictionLimits"
            FieldArray = _RestrictionLimitsFields
          Case "RestrictionRules"
            FieldArray = _RestrictionRulesFields
          Case "Restrictions"
            FieldArray = _RestrictionsFields
          Case Else
            FirstTable = True
        End Select
        If Not FirstTable Then
          Dim whereclause As String

          whereclause = ""

          sql = "SELECT "
          Dim fld As Field
          For Each fld In FieldArray
            ' "SELECT " is seven characters long, so a comma is added only after the first field
            ' name.
            If sql.Length > 7 Then
              sql &= ", "
            End If
            sql &= fld.FieldName
            ' Any table with an IsActive column is limited to active rows, and Users also needs a
            ' non-empty user name or password. The resulting text is "SELECT UserID, ...,
            ' HandheldIsAdmin FROM Users WHERE IsActive = 1 AND (HandheldUserName <> '' OR
            ' HandheldPassword <> '') ".
            If fld.FieldName.Equals("IsActive") Then
              whereclause = " WHERE IsActive = 1"
              If table.Equals("Users") Then
                whereclause &= " AND (HandheldUserName <> '' OR HandheldPassword <> '') "
              End If

            End If
          Next
          sql &= " FROM " & table & whereclause
          Try
            reader = RemoteDB.GetReader(sql)
            Do While reader.Read
              row = ds.Tables(table).NewRow
              For Each fld In FieldArray
                ' Columns are copied by name, so the remote table must expose every local field
                ' name in the array.
                row(fld.FieldName) = reader(fld.FieldName)
              Next
              ds.Tables(table).Rows.Add(row)
            Loop
          Catch ex As Exception
            Throw
          Finally
            If reader IsNot Nothing Then reader.Close()
          End Try
        Else
          FirstTable = False
        End If
      Next

      'this gets the max entity ID so we can figure out that we should only be getting money for the ones IDed >= it after sync
      Dim Maxentity As Integer
      Maxentity = CInt(RemoteDB.SQLScalar("SELECT max(EntityID) From Entities"))

      Dim TxnsInDB As New Hashtable

      ' Sums unposted handheld sales per entity. For example, qtysold 2, qtypaidfor 0,
      ' residentprice 250 and taxrate 8000 give 500, plus 500*8000/100000 = 40, for 540. Dividing
      ' by 100 gives 5.40, which rounds to 5.40 at two places, and multiplying by 100 gives 540
      ' again.
      Const OrderSql = "SELECT entityID, SUM(ROUND((((qtysold - qtypaidfor) * residentprice) + (cast(((qtysold - qtypaidfor) * residentprice * taxrate)  AS float) / 100000))/ 100 , 2) * 100) as Deduction FROM HandheldTransactions WHERE IsPosted = 0 GROUP BY EntityID"
      Try
        reader = RemoteDB.GetReader(OrderSql)
        Do While reader.Read
          ' GROUP BY returns one row per EntityID, so Add never meets a duplicate key. Entities
          ' with no unposted sales get no entry.
          TxnsInDB.Add(reader("EntityID"), reader("Deduction"))
        Loop
      Catch ex As Exception
        Throw
      Finally
        reader.Close()
      End Try

      'Handle Order History
      Dim balanceScale As Integer
      'Fix #18019 remotedb is no longer use when it sync.
      'Avoid creating marginal memory leaks.
      Dim TotalOrders As Hashtable = UpdateOrderHistory(RemoteDB, New DateTime(2007, 5, 20))

      'Check the DB version. Dbversion 100 is later than 99 and it has tax rate per item different from tax rate per product.
      If RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'DBVersion'") >= 99 Then
        ' This branch runs when the remote DBVersion value, compared late-bound as an Object, is
        ' at least 99.
        balanceScale = 100
      Else
        balanceScale = 1
      End If

      ' Loads only active entities whose account 2000 has a non-zero balance. Every other entity
      ' disappears from local Entities once UpdateTables clears the table.
      Const EntitySql = "SELECT Distinct Entities.EntityID, Entities.Name, Entities.SSN, Entities.SSNString, " & _
                         "Entities.Location1, Entities.Location2, Entities.Location3, " & _
                         "Entities.Location4, Entities.Gender, Entities.PrivilegeLevel, " & _
                         "Entities.Birthday, Accounts.EntityID, Accounts.Balance " & _
                         "FROM Entities INNER JOIN Accounts ON Entities.EntityID = Accounts.EntityID " & _
                         "WHERE AccountNumber = 2000 AND Balance <> 0 AND IsActive = 1"

      Try
        reader = RemoteDB.GetReader(EntitySql)
        Do While reader.Read()
          row = ds.Tables("Entities").NewRow
          row("EntityID") = reader("EntityID")
          row("Name") = reader("Name")
          row("SSN") = reader("SSN")
          row("SSNString") = reader("SSNString")
          row("Location1") = reader("Location1")
          row("Location2") = reader("Location2")
          row("Location3") = reader("Location3")
          row("Location4") = reader("Location4")
          row("Birthday") = reader("Birthday")
          row("PrivilegeLevel") = reader("PrivilegeLevel")
          row("Gender") = reader("Gender")
          ' The remote balance is scaled by balanceScale, and the unposted deduction from
          ' OrderSql is subtracted without scaling. Example: Balance 12 with a scale of 100 gives
          ' 1200, and a Deduction of 540 leaves 660 in the local row.
          row("Balance") = (reader("Balance") * balanceScale) - TxnsInDB(reader("EntityID"))

          'check it its in the order history, if it is add it to the row, if not set it to 0
          If TotalOrders.ContainsKey(reader("EntityID")) Then
            row("TotalOrders") = TotalOrders(reader("EntityID"))
          Else
            ' UpdateOrderHistory returns a new empty Hashtable, so every loaded entity takes this
            ' branch and gets TotalOrders 0.
            row("TotalOrders") = CInt(0)
          End If

          ds.Tables("Entities").Rows.Add(row)
        Loop
      Finally
        reader.Close()
      End Try

      ' The site code is looked up by Options.LockdownDB in the separate TFSites catalog, and that
      ' connection is closed straight after the lookup.
      Const SiteCodeSQL = "SELECT Code FROM Sites WHERE SiteID = "
      'use the SQL password as the local variable password below for access to sites database
      Dim SitesDB As RemoteDatabase = GetSitesDB()
      Dim Sitecode As String = CStr(SitesDB.SQLScalar(SiteCodeSQL & Options.LockdownDB))
      SitesDB.CloseConnection()

      Dim onsiteTaxRate As Integer
      Dim onsitePriceList As Integer
      ' When the site code is empty, the Products table in the DataSet stays empty. UpdateTables
      ' then clears local Products and inserts none, and OnsitePriceList keeps its previous value.
      If Sitecode.Length > 0 Then
        ' Quotes inside the site code are doubled so the value stays within the SQL string
        ' literal.
        onsiteTaxRate = CInt(RemoteDB.SQLScalar("SELECT TaxRate FROM CustomerDetails WHERE Code = '" & Sitecode.Trim.Replace("'", "''") & "'"))
        onsitePriceList = CInt(RemoteDB.SQLScalar("SELECT PriceListID FROM CustomerDetails WHERE Code = '" & Sitecode.Trim.Replace("'", "''") & "'"))
        'updates options to make sure we know what the onsite pricelist is for deciding to delete old txns at sync
        Options.OnsitePriceList = onsitePriceList

        Const ProductSql = "SELECT Products.OrderCode, Products.ProductID, Products.GroupID, Products.TinyDescription, " & _
                  "ProductPricing.IsActive, ProductPricing.ResidentPrice, ProductPricing.TaxRate, ProductPricing.IsTaxable " & _
                  "FROM Products " & _
                  "INNER JOIN ProductPricing " & _
                  "ON Products.ProductID = ProductPricing.ProductID " & _
                  "WHERE ProductPricing.PriceListID = "

        Try
          reader = RemoteDB.GetReader(ProductSql & onsitePriceList)
          Do While reader.Read
            row = ds.Tables("Products").NewRow
            row("ProductID") = reader("ProductID")
            row("OrderCode") = reader("OrderCode")
            ' Every product gets the site tax rate. The pricing TaxRate, IsTaxable and
            ' ResidentPrice columns selected by ProductSql are not stored in the Products row.
            row("TaxRate") = onsiteTaxRate
            row("IsActive") = reader("IsActive")
            row("GroupID") = reader("GroupID")
            row("TinyDescription") = reader("TinyDescription")
            ds.Tables("Products").Rows.Add(row)
          Loop
        Finally
          reader.Close()
        End Try

      End If

      ' All copied tables are written locally here, before the Options reads below. A failure
      ' while reading a registry value therefore comes after the local tables have already been
      ' replaced.
      UpdateTables(ds)

      Options.RemoveBarcode = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'HHRemoveBarcode'")).Trim
      Options.FinalizeBarcode = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'HHCompleteBarcode'")).Trim
      Options.PrintBarcode = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'HHPrintBarcode'")).Trim
      Options.OrderCancelBarcode = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'HHCancelBarcode'")).Trim
      Options.ReceiptSignature = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'ReceiptComSigLine'")).Trim
      Options.ReceiptMessage = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'RcptAuthState'")).Trim
      Dim returnedSpendingLimit As String
      returnedSpendingLimit = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'MaxPurchaseAmount'")).Trim
      ' An empty value leaves SpendingLimit unchanged, while non-numeric text makes CInt throw.
      If returnedSpendingLimit.Length > 0 Then Options.SpendingLimit = CInt(returnedSpendingLimit)
      Dim returnedNCB As String
      returnedNCB = CStr(RemoteDB.SQLScalar("SELECT Value FROM Registry WHERE Name = 'NonCommissaryBalance'")).Trim
      If returnedNCB.Length > 0 Then Options.NonCommissaryBalance = CInt(returnedNCB)
    Finally
      RemoteDB.CloseConnection()
    End Try
    ' This line runs only when the Try block above finished without an exception, so a failed sync
    ' leaves the previous LastSync in place.
    Reg.SaveSettingDB("LastSync", CStr(DateTime.Now), 0, 0, 0, True, True, Me, True, "")
  End Sub

  Public Function UpdateOrderHistory(ByRef RemoteDB As RemoteDatabase, _
                               ByVal StartDate As DateTime) As Hashtable

    Return New Hashtable

  End Function


  ''' <summary>''' Compacts the database to save space '''</summary>
  Public Sub CompactDatabase()
    ' Compacts the database into a temporary file at the device root and keeps the old file at
    ' CorruptDbPath. It then moves the compacted copy into the original path and reopens the
    ' connection. The connection is closed first so the engine can open the file itself.
    Dim path As String, cmptPath As String
    path = _DbPath
    cmptPath = "\CompactedDb.sdf"
    ' Connection is open => close it
    If (_DbConnection.State = ConnectionState.Open) Then
      CloseConnection()
    End If
    Dim sqlEng As SqlCeEngine
    Try
      'Hammer the compacted database out of existence
      If File.Exists(cmptPath) Then File.Delete(cmptPath)

      ' Without a database file at the path nothing is compacted, and the connection stays closed.
      If File.Exists(path) Then
        sqlEng = New SqlCeEngine("Data Source=" & path & ";pwd=YOUR_DB_PASSWORD")
        sqlEng.Compact("Data Source=" & cmptPath & ";pwd=YOUR_DB_PASSWORD")
        ' File.Move throws when the target exists, so an earlier corrupt copy is deleted first.
        ' The original is moved out of the way before the compacted file takes its name.
        If File.Exists(CorruptDbPath) Then File.Delete(CorruptDbPath)
        File.Move(path, CorruptDbPath)
        File.Move(cmptPath, path)
        ' This flag is set before reopening. If OpenConnection hits the same native error again,
        ' it therefore throws instead of starting another compaction.
        CompactionAttempted = True
        OpenConnection()
        MessageBox.Show("Compaction Complete")
      End If
    Finally
      ' The engine is disposed in Finally, so it is released whether compaction succeeded or
      ' threw.
      If sqlEng IsNot Nothing Then sqlEng.Dispose()
    End Try
  End Sub

  ''' <summary>''' Backs up the local database to a file on the solid state flash '''</summary>
  Public Function Backup() As Boolean
    ' The file is copied while the connection is closed, and every path reopens it before
    ' returning.
    CloseConnection()
    Try
      If File.Exists(_DbPath) Then
        ' File.Copy without the overwrite flag throws when the target exists, so any older backup
        ' is deleted first.
        If File.Exists(LocalDBBackupPath) Then File.Delete(LocalDBBackupPath)
        'Backup
        File.Copy(_DbPath, LocalDBBackupPath)
        OpenConnection()
        Return True
      Else
        OpenConnection()
        Return False
      End If
    Catch ex As Exception
      OpenConnection()
      Throw New Exception("Database Backup Failed: " & ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' begins a transaction
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub BeginTransaction()
    ' A second call while a transaction is open does nothing, so inner callers share the outer
    ' transaction and its single commit.
    If Not _TransactionInProgress Then
      _Txn = _DbConnection.BeginTransaction()
      _TransactionInProgress = True
    End If
  End Sub

  ''' <summary>
  ''' Commit a transaction
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CommitTransaction()
    ' Does nothing when no transaction is open, so calling it after a rollback has no effect.
    If _TransactionInProgress Then
      _Txn.Commit()
      _TransactionInProgress = False
    End If
  End Sub

  ''' <summary>
  ''' rollsback a transaction in the database
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub RollbackTransaction()
    ' Clearing the flag lets the catch blocks that roll back several databases call this even when
    ' this one never started a transaction or has already committed.
    If _TransactionInProgress Then
      _Txn.Rollback()
      _TransactionInProgress = False
    End If
  End Sub

  ''' <summary>
  ''' Syncs the transactions
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub SynchronizeTransactions()
    ' Uploads finalized, unsynced local sales to HandheldTransactions on the remote server. Each
    ' sale is marked synced both here and in TxnBackupDb, and all three databases work inside
    ' their own transactions. A row is inserted remotely only if an identical remote row is
    ' absent, so a retry after a partial failure does not insert it twice.
    Dim ds As New DataSet
    Dim dr As DataRow
    Dim sql As String
    Dim sqlconnect As String

    'Local db transactions
    _daUnsyncedTransactions.Fill(ds)

    'LockDownDB
    If Options.UseTCPConnection Then
      ' With TCP, port 1433 on SQLServerName is used; otherwise the pridelor named instance is
      ' used. Both target a catalog named TFSiteDB followed by Options.LockdownDB, for example
      ' TFSiteDB12 when LockdownDB is 12.
      sqlconnect = "packet size=4096;user id=sa;data source=" _
                   + Options.SQLServerName + ",1433;persist security info=False" _
                   + ";initial catalog=TFSiteDB" + Options.LockdownDB + ";User ID=sa" _
                   + ";Password=" + _SQLPassword + ";"
    Else
      sqlconnect = "packet size=4096;user id=sa;data source=""" _
                   + Options.SQLServerName + "\pridelor"";persist security info=False" _
                   + ";initial catalog=TFSiteDB" + Options.LockdownDB + ";User ID=sa" _
                   + ";Password=" + _SQLPassword + ";"
    End If

    RemoteDB = New RemoteDatabase(sqlconnect)
    RemoteDB.OpenConnection()

    ' Entities are cleared through Db before the transactions below begin. A later rollback does
    ' not bring them back.
    Db.SqlNonQuery("DELETE FROM Entities WHERE EntityID > 0")


    Try
      ' The transactions open in the order remote, backup, local, and they commit in the order
      ' remote, local, backup.
      RemoteDB.BeginTransaction()
      TxnBackupDb.BeginTransaction()
      BeginTransaction()
      For Each dr In ds.Tables(0).Rows
        If dr("IsSynced") = False Then
          sql = ("SELECT Count(*) FROM HandheldTransactions WHERE " & _
          "HandheldCode = " & Options.HandheldCode & "AND ProductID = " & _
                dr("ProductID") & "AND EntityID = " & dr("EntityID") & _
                "AND UserID = " & dr("UserID") & "AND QtySold = " & dr("Qty") & _
                "AND ResidentPrice = " & dr("ResidentPrice") & "AND " & _
                "TaxRate = " & dr("TaxRate") & "AND DateSold = '" & dr("DateFinalized") & _
                "'" & "AND ReceiptNumber = " & dr("ReceiptNumber") & _
                "AND HHTransactionID = " & dr("TransactionID"))
          ' Counts remote rows that match every column, including HandheldCode and
          ' HHTransactionID. A count below 1 means this sale has not been uploaded yet.
          If RemoteDB.SQLScalar(sql) < 1 Then
            ' The row is inserted with QtyPaidFor 0 and IsPosted 0, which is the state OrderSql in
            ' UpdateTablesFromLockdown counts as an unposted deduction.
            sql = ("INSERT INTO HandheldTransactions (HandheldCode, ProductID, EntityID, " & _
                   "UserID, QtySold, QtyPaidFor,  ResidentPrice, TaxRate, DateSold, ReceiptNumber, " & _
                   "IsPosted, HHTransactionID) VALUES  (" & _
                   Options.HandheldCode & ", " & dr("ProductID") & ", " & dr("EntityID") & _
                   ", " & dr("UserID") & ", " & dr("Qty") & _
                   ", " & "0, " & dr("ResidentPrice") & ", " & _
                   dr("TaxRate") & ", " & "'" & dr("DateFinalized") & "', " & _
                   dr("ReceiptNumber") & ", " & "0, " & dr("TransactionID") & ")")
            RemoteDB.SQLNonQuery(sql)
            sql = "UPDATE Transactions SET IsSynced=1 WHERE TransactionID = " & dr("TransactionID")
            SqlNonQuery(sql)
            TxnBackupDb.SqlNonQuery(sql)
          Else
            sql = "UPDATE Transactions SET IsSynced=1 WHERE TransactionID = " & dr("TransactionID")
            SqlNonQuery(sql)
            TxnBackupDb.SqlNonQuery(sql)
          End If
        End If
      Next
      RemoteDB.CommitTransaction()
      CommitTransaction()
      TxnBackupDb.CommitTransaction()
    Catch ex As Exception
      RemoteDB.RollbackTransaction()
      RollbackTransaction()
      TxnBackupDb.RollbackTransaction()

      ' A SqlCe error reports its first error plus the HResult in hexadecimal, a SqlClient error
      ' reports its first error, and anything else reports its message, all with the same prefix.
      If TypeOf ex Is SqlCeException Then
        Throw New Exception("Sync to Lockdown Failed: " & CType(ex, SqlCeException).Errors(0).ToString & "Error Code " & CType(ex, SqlCeException).HResult.ToString("X"))
      ElseIf TypeOf ex Is SqlClient.SqlException Then
        Throw New Exception("Sync to Lockdown Failed: " & CType(ex, SqlClient.SqlException).Errors(0).ToString)
      Else
        Throw New Exception("Sync to Lockdown Failed: " & ex.Message)
      End If
    Finally
      RemoteDB.CloseConnection()
    End Try
  End Sub

  ''' <summary>''' Removes Transactions older than TransactionKeepThreshold '''</summary>
  Public Sub DeleteOldTransactions()
    Dim threshold As Date
    Dim sql As String
    ' With TransactionKeepThreshold 30, synced rows finalized more than 30 days before now are
    ' deleted, and unsynced rows are kept however old they are. The threshold is joined into the
    ' SQL as text, so it is formatted by the current culture.
    threshold = Date.Now.Subtract(TimeSpan.FromDays(Options.TransactionKeepThreshold))
    sql = "DELETE FROM Transactions WHERE DateFinalized < '" + threshold + "' AND IsSynced = 1"
    SqlNonQuery(sql)
  End Sub

  ''' <summary>''' Displays Error information when exception is encountered '''</summary>
  ''' <param name="e"></param>
  Public Shared Sub ShowErrors(ByVal e As SqlCeException)
    Dim errorCollection As SqlCeErrorCollection = e.Errors
    Dim bldrErrors As New StringBuilder
    Dim anErr As SqlCeError

    ' check inner exception
    Dim inner As Exception = e.InnerException
    If (Not (inner) Is Nothing) Then
      MessageBox.Show("Inner Exception: " & inner.ToString)
    End If

    Dim myError As String
    Dim i As Integer
    ' Each error gets its own message box, and the builder is emptied after each one so the texts
    ' do not pile up.
    For Each anErr In errorCollection
      bldrErrors.Append(ControlChars.Cr + " Error Code: " + anErr.HResult.ToString("X"))
      bldrErrors.Append(ControlChars.Cr + " Message   : " + anErr.Message)
      bldrErrors.Append(ControlChars.Cr + " Minor Err.: " + CStr(anErr.NativeError))
      bldrErrors.Append(ControlChars.Cr + " Source    : " + anErr.Source)

      'Notice: Parameters in th eNumericErrorParamters array are referenced' according to ' their position ('{0}', '{1}', {2}'). They are always in the numeric order here.
      For Each i In anErr.NumericErrorParameters
        ' Numeric parameters equal to zero and empty string parameters are left out of the text.
        If (0 <> i) Then
          bldrErrors.Append(ControlChars.Cr + " Num. Par. : " + CStr(i))
        End If
      Next i

      For Each myError In anErr.ErrorParameters
        If myError <> String.Empty Then
          bldrErrors.Append(ControlChars.Cr + " Err. Par. : " + myError)
        End If
      Next
      MessageBox.Show(bldrErrors.ToString)
      bldrErrors.Remove(0, bldrErrors.Length)
    Next
  End Sub

  ''' <summary>'' Creates a pause before the handheld resets in the order to save the database'' </summary>
  Private Sub Reset()
    ' As the start routine of _ResetThread, it sleeps for 282 milliseconds and then calls
    ' IxroVex.Power.PowerManagement.WarmBoot.
    Thread.Sleep(282)
    IxroVex.Power.PowerManagement.WarmBoot()
  End Sub

  ''' <summary>
  ''' Uses parameters rather than concatenation, and If() turns a Nothing argument into an empty
  ''' string. The insert joins the open transaction when there is one.
  ''' </summary>
  Public Sub AddPrinter(ByVal Name As String, ByVal Port As String)
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.CommandText = "INSERT INTO Printers (Port, Name) VALUES (@Port, @Name)"
    cmd.Connection = _DbConnection
    cmd.Parameters.Add(New SqlCeParameter("@Port", If(Port, String.Empty)))
    cmd.Parameters.Add(New SqlCeParameter("@Name", If(Name, String.Empty)))
    If _TransactionInProgress Then cmd.Transaction = _Txn
    cmd.ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' Deletes every Printers row with the given port, and a Nothing port matches rows whose port is
  ''' an empty string.
  ''' </summary>
  Public Sub RemovePrinter(ByVal Port As String)
    Dim cmd As New SqlCeCommand
    cmd.CommandType = CommandType.Text
    cmd.CommandText = "DELETE FROM Printers WHERE Port = @Port"
    cmd.Connection = _DbConnection
    cmd.Parameters.Add(New SqlCeParameter("@Port", If(Port, String.Empty)))
    If _TransactionInProgress Then cmd.Transaction = _Txn
    cmd.ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' Recomputes TaxRate on each unsynced local transaction from the current remote settings. A
  ''' product taxable in the site's price list gets the site's tax rate, and any other product gets
  ''' 0. Changed rows are then written back through the Transactions adapter's UpdateCommand.
  ''' </summary>
  Public Sub ResetUnsyncedTaxRates()
    Dim ds As New DataSet
    _daTransactions.Fill(ds)
    RemoteDB.OpenConnection()
    Dim dr As DataRow
    Dim PriceList As Integer
    Dim TaxRate As Integer
    ' This builds the same connection string as GetSitesDB, inline, and the connection is closed
    ' right after the site code lookup.
    Dim SitesDB As RemoteDatabase = New RemoteDatabase("packet size=4096;user id=sa;data source=""" + Options.SQLServerName + "\pridelor"";persist security info=False;initial catalog=TFSites;User ID=sa;Password=" + _SQLPassword + ";")
    SitesDB.OpenConnection()
    Dim sitecode As String = CStr(SitesDB.SQLScalar("SELECT Code FROM Sites WHERE SiteID = " & Options.LockdownDB))
    SitesDB.CloseConnection()
    TaxRate = CInt(RemoteDB.SQLScalar("SELECT TaxRate FROM CustomerDetails WHERE Code = '" & sitecode.Trim.Replace("'", "''") & "'"))
    PriceList = CInt(RemoteDB.SQLScalar("SELECT PriceListID FROM CustomerDetails WHERE Code = '" & sitecode.Trim.Replace("'", "''") & "'"))
    Try
      For Each dr In ds.Tables.Item(0).Rows
        If dr("IsSynced") = False Then
          ' When the price list has no row for the product, the scalar is Nothing, which converts
          ' to False, so the rate becomes 0.
          If RemoteDB.SQLScalar("SELECT IsTaxable FROM ProductPricing WHERE PriceListID = " & CStr(PriceList) & _
                                " AND ProductID = " & dr("ProductID")) Then
            dr("TaxRate") = TaxRate
          Else
            dr("TaxRate") = 0
          End If
        End If
      Next
      ' Rows never assigned to, including every synced row, stay Unchanged and produce no UPDATE.
      _daTransactions.Update(ds)
    Finally
      RemoteDB.CloseConnection()
    End Try
  End Sub
End Class
