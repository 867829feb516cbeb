Imports System.Data.SqlClient

''' <summary>The sync with the site's server (its stand-in) and DatabaseTest, through the program's classes.</summary>
Public Class SiteServerTests
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so Handheld.Start runs before every test and each
    ''' test begins from a started handheld.
    ''' </summary>
    Public Sub New()
        Handheld.Start()
    End Sub

    <Fact>
    Public Sub FullSyncFillsAnEmptyHandheldFromTheSite()
        ' A second resident with $10.00 and one unposted sale of 333 at 7% (356 with tax), and a
        ' product priced only on another price list.
        Dim siteDb As RemoteDatabase = Handheld.Site("TFSiteDB1")
        ' The fixed ID 2 rows are deleted before they are inserted, so a rerun does not collide
        ' with rows left by an earlier run.
        For Each sql As String In {"DELETE FROM Entities WHERE EntityID = 2", "DELETE FROM Accounts WHERE EntityID = 2",
                "DELETE FROM HandheldTransactions WHERE EntityID = 2", "DELETE FROM Products WHERE ProductID = 2", "DELETE FROM ProductPricing WHERE PricingID = 2",
                "INSERT INTO Entities VALUES (2, 'ROE, RICHARD', 987654321, '1002', 'B', '1', '2', '3', '1990-01-02 00:00:00', 'M', 1, 1)",
                "INSERT INTO Accounts (EntityID, AccountNumber, Balance) VALUES (2, 2000, 10.00)",
                "INSERT INTO HandheldTransactions (HandheldCode, ProductID, EntityID, UserID, QtySold, QtyPaidFor, ResidentPrice, TaxRate, DateSold, ReceiptNumber, IsPosted, HHTransactionID) VALUES (99, 1, 2, 1, 1, 0, 333, 7000, '2026-01-01 10:00:00', 1, 0, 1)",
                "INSERT INTO Products VALUES (2, 102, 'CANDY', 1)", "INSERT INTO ProductPricing VALUES (2, 2, 2, 99, 7000, 1, 1)"}
            siteDb.SQLNonQuery(sql)
        Next
        siteDb.CloseConnection()
        ' Emptying these local tables means every row asserted below can only have come from the
        ' sync.
        For Each table As String In {"Users", "Entities", "Products", "ProductUPCs", "ProductPricing"}
            Db.SqlNonQuery("DELETE FROM " & table)
        Next
        ' FinalizeBarcode is cleared first, so the COMPLETE check at the end proves the sync set
        ' it.
        Options.FinalizeBarcode = ""

        Handheld.Sync()

        Assert.Equal("ADMIN", Db.SQLScalar("SELECT HandheldUserName FROM Users WHERE UserID = 1"))
        ' The site balance 10.00 is compared here as 1000, and the unposted sale comes to 356 with
        ' tax, so the handheld should hold 1000 - 356 = 644.
        Assert.Equal(1000 - 356, Db.SQLScalar("SELECT Balance FROM Entities WHERE EntityID = 2"))
        ' A count of one shows that product 2, priced only on another price list, was not brought
        ' over.
        Assert.Equal(1, Db.SQLScalar("SELECT COUNT(*) FROM Products"))
        Assert.Equal("SOAP", Db.SQLScalar("SELECT TinyDescription FROM Products WHERE ProductID = 1"))
        Assert.Equal(150, Db.SQLScalar("SELECT ResidentPrice FROM ProductPricing WHERE PriceListID = 1 AND ProductID = 1"))
        Assert.Equal("COMPLETE", Options.FinalizeBarcode)
        Assert.Equal(5000, Options.SpendingLimit)
        Assert.True(ProductHash.Contains(Soap))
    End Sub

    ''' <summary>
    ''' Counts the site rows for handheld code 12. It opens and closes its own site connection on
    ''' each call, so it can be used before and after a sync.
    ''' </summary>
    Private Shared Function Uploaded() As Integer
        Dim siteDb As RemoteDatabase = Handheld.Site("TFSiteDB1")
        ' Assigning to the function name sets the return value and still lets CloseConnection run
        ' afterwards.
        Uploaded = siteDb.SQLScalar("SELECT COUNT(*) FROM HandheldTransactions WHERE HandheldCode = 12")
        siteDb.CloseConnection()
    End Function

    <Fact>
    Public Sub TransactionsSyncUploadsFinalizedRowsOnceAndMarksThemSyncedInBothDatabases()
        ' SoldReceipt(1) leaves finalized, unsynced rows. The pending > 0 check keeps the later
        ' equalities from passing with nothing to upload.
        SoldReceipt(1)
        Dim before As Integer = Uploaded()
        Dim pending As Integer = Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE IsSynced = 0 AND DateFinalized IS NOT NULL")
        Assert.True(pending > 0)

        Db.SynchronizeTransactions()
        Handheld.Sync()
        ' The site count must rise by exactly pending, so each finalized row reaches the site
        ' once.
        Assert.Equal(before + pending, Uploaded())
        Assert.Equal(0, Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE IsSynced = 0 AND DateFinalized IS NOT NULL"))
        ' The backup database must be marked synced as well as the main one.
        Assert.Equal(0, TxnBackupDb.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE IsSynced = 0 AND DateFinalized IS NOT NULL"))

        ' A row posted before but not marked synced here is recognised, not posted twice; so it is
        ' over TCP too.
        Db.SqlNonQuery("UPDATE Transactions SET IsSynced = 0")
        ' The TCP option is on only for this call and is reset straight away, so later code uses
        ' the default path.
        Options.UseTCPConnection = True
        Db.SynchronizeTransactions()
        Options.UseTCPConnection = False
        ' An unchanged site count shows the rows re-sent after IsSynced was cleared were
        ' recognized and not inserted again.
        Assert.Equal(before + pending, Uploaded())
        Handheld.Sync()
        Assert.Equal(0, Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE IsSynced = 0"))
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsWithTheSqlErrorThatIsReported()
        Dim failure As String = Nothing
        Dim s As New Synchronizer
        ' The lambda captures failure, so the message raised through SyncFailed can be checked
        ' after the call.
        AddHandler s.SyncFailed, Sub(m) failure = m
        Db.SQLPassword = "wrong password"
        Try
            s.SynchronizeTransactions()
        Finally
            ' The Finally block restores the password and reinitializes the remote database even
            ' if SynchronizeTransactions throws, so later tests can still log in.
            Db.SQLPassword = Handheld.Password
            Globals.InitializeRemoteDB(Handheld.Password)
        End Try
        Assert.StartsWith("Sync to Lockdown Failed: ", failure)
        ' The reported text must carry the server's own login error, not only the prefix.
        Assert.Contains("Login failed for user 'sa'", failure)
    End Sub

    Private Shared Function Sites() As DatabaseTest
        ' Each call returns a new DatabaseTest on TFSites, with its own connection.
        Return New DatabaseTest(DataProviderType.SQLSERVER, Handheld.ConnectionString("TFSites"))
    End Function

    <Fact>
    Public Sub GroupedCriteriaSearchAndsAnOrGroup()
        Dim dt As DatabaseTest = Sites()
        dt.SQLNonQuery("DELETE FROM Sites WHERE SiteID IN (7, 8)")
        dt.SQLNonQuery("INSERT INTO Sites VALUES (7, 'Closed Annex', 'ANX', 0)")
        dt.SQLNonQuery("INSERT INTO Sites VALUES (8, 'East Wing', 'EAST', 1)")
        ' JoinConnection gives the adapter the same connection dt uses, so DBSelectQuery fills ds
        ' through it.
        Dim da As New SqlDataAdapter("SELECT * FROM Sites", CType(dt.JoinConnection(), SqlConnection))
        Dim ds As New DataSet
        dt.AddSelectGroup(0, 0, SearchParameterGroup.LogicalOperationEnum.AndOperation)
        ' Group 1 is an OR group with 0, the AND group, as its second argument. The result expects
        ' IsActive AND (Code = ANX OR Code = EAST): site 7 is inactive and drops out, site 8
        ' passes, and site 1 matches neither code.
        dt.AddSelectGroup(1, 0, SearchParameterGroup.LogicalOperationEnum.OrOperation)
        dt.AddSelectParameter("IsActive", True, SearchParameter.ParamTestEnum.Equal, SearchParameter.OrderCriteriaEnum.Descending, False, 0)
        dt.AddSelectParameter("Code", "ANX", SearchParameter.ParamTestEnum.Equal, SearchParameter.OrderCriteriaEnum.None, False, 1)
        dt.AddSelectParameter("Code", "EAST", SearchParameter.ParamTestEnum.Equal, SearchParameter.OrderCriteriaEnum.None, False, 1)
        dt.DBSelectQuery(True, ds, da)
        dt.CloseConnection()
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("EAST", ds.Tables(0).Rows(0)("Code"))
    End Sub

    <Fact>
    Public Sub TableJoinedInAChildGroupIsAddedToTheFromList()
        Dim dt As New DatabaseTest(DataProviderType.SQLSERVER, Handheld.ConnectionString("TFSiteDB1"))
        Dim da As New SqlDataAdapter("SELECT Products.* FROM Products", CType(dt.JoinConnection(), SqlConnection))
        Dim ds As New DataSet
        dt.AddSelectGroup(1, 0, SearchParameterGroup.LogicalOperationEnum.AndOperation)
        ' With NoTest and True as the fifth argument, this entry names ProductUPCs as a table to
        ' join rather than a column to test.
        dt.AddSelectParameter("ProductUPCs", Nothing, SearchParameter.ParamTestEnum.NoTest, SearchParameter.OrderCriteriaEnum.None, True, 1)
        ' Passthrough places the join condition into the query as written.
        dt.AddSelectParameter("ProductUPCs.ProductID = Products.ProductID", Nothing, SearchParameter.ParamTestEnum.Passthrough, SearchParameter.OrderCriteriaEnum.None, False, 1)
        dt.AddSelectParameter("UPC", Soap, SearchParameter.ParamTestEnum.Equal, SearchParameter.OrderCriteriaEnum.None, False, 1)
        dt.DBSelectQuery(True, ds, da)
        dt.CloseConnection()
        ' A single row shows that the join with the UPC test matched exactly one product.
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("SOAP", ds.Tables(0).Rows(0)("TinyDescription"))
    End Sub

    <Fact>
    Public Sub DataSetUpdatedThroughTheCommandBuilderIsReadBack()
        ' A separate DatabaseTest removes any WEST row left by an earlier run before the dataset
        ' is read.
        Sites().SQLNonQuery("DELETE FROM Sites WHERE Code = 'WEST'")
        Dim dt As DatabaseTest = Sites()
        Dim ds As DataSet = dt.GetDataSet("SELECT * FROM Sites")
        Dim row As DataRow = ds.Tables(0).NewRow()
        row("Name") = "West Wing"
        row("Code") = "WEST"
        row("IsActive") = True
        ds.Tables(0).Rows.Add(row)
        ' Site 1 is edited as well, so UpdateDataSet must apply an update alongside the insert.
        ds.Tables(0).Select("SiteID = 1")(0)("Name") = "Main Facility"
        ' The same select text is passed again, and the insert is confirmed by reading it back
        ' through SQL.
        dt.UpdateDataSet(ds, "SELECT * FROM Sites")
        Assert.Equal("West Wing", dt.SQLScalar("SELECT Name FROM Sites WHERE Code = 'WEST'"))
        Assert.Equal(True, dt.SQLScalar("SELECT IsActive FROM Sites WHERE Code = 'WEST'"))
    End Sub

    <Fact>
    Public Sub BackupIsRestoredByAttachAndGoneAfterDetach()
        Dim dt As DatabaseTest = Sites()
        Dim folder As String = Directory.GetCurrentDirectory()
        dt.Backup("TFSites", folder, "backup password")
        dt.Attach("TFSitesRestored", Path.Combine(folder, "TFSites.bak"), "")
        Dim restored As New DatabaseTest(DataProviderType.SQLSERVER, Handheld.ConnectionString("TFSitesRestored"))
        ' The restored copy holds the same site 1 code as the source.
        Assert.Equal("MAIN", restored.SQLScalar("SELECT Code FROM Sites WHERE SiteID = 1"))
        dt.Detach("TFSitesRestored")
        ' Clearing the pools drops pooled connections to the detached database, so the next query
        ' must open a new connection and fail.
        SqlConnection.ClearAllPools()
        Dim ex = Assert.Throws(Of SqlException)(Function() restored.SQLScalar("SELECT COUNT(*) FROM Sites"))
        ' The failure must be a SqlException with Number 4060, not some other error.
        Assert.Equal(4060, ex.Number)
    End Sub
End Class
