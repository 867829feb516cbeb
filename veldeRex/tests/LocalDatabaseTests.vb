Imports System.Data.SqlServerCe

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The local databases (SQL Server CE's stand-in) through the program's own classes.</summary>
Public Class LocalDatabaseTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, but Handheld.Start returns at once after its
    ''' first call. The setup is therefore done once per run and shared by all tests, which is why
    ''' the assembly turns parallel runs off.
    ''' </summary>
    Public Sub New()
        Handheld.Start()
    End Sub

    <Fact>
    Public Sub NewDatabaseGetsItsTablesCountersAndVersion6()
        ' Both databases must come out the same way: DBVersion 6, both counters at 1 or more, and
        ' no printer on port 0 or pricing row with ID 0.
        For Each d As Database In {Db, TxnBackupDb}
            Assert.Equal("6", Reg.GetSettingDB("DBVersion", "0", d, False))
            Assert.True(CInt(Reg.GetSettingDB("TransactionID", "0", d, False)) >= 1)
            Assert.True(CInt(Reg.GetSettingDB("CurrentReceiptNumber", "0", d, False)) >= 1)
            Assert.Equal(0, d.SQLScalar("SELECT COUNT(*) FROM Printers WHERE Port = 0"))
            Assert.Equal(0, d.SQLScalar("SELECT COUNT(*) FROM ProductPricing WHERE PricingID = 0"))
        Next
    End Sub

    <Fact>
    Public Sub SettingsAreKeptBySiteAndUserAndTheSafeSaveNeedsTheStoredPriorValue()
        ' A save without user arguments is site-wide, while the long overload stores a value for
        ' user 7 alone. A Registry built for user 7 reads that value, and the site-wide Reg falls
        ' back to "none".
        Reg.SaveSettingDB("TestSiteWide", "site", Db, False)
        Reg.SaveSettingDB("TestUserOnly", "user 7", 0, 0, 7, True, False, Db, False)
        Assert.Equal("site", Reg.GetSettingDB("TestSiteWide", "none", Db, False))
        Assert.Equal("user 7", New Registry(Db, 0, 0, 7).GetSettingDB("TestUserOnly", "none", Db, False))
        Assert.Equal("none", Reg.GetSettingDB("TestUserOnly", "none", Db, False))
        ' Saving a site-wide name for user 7 adds that user's own row, yet the later reads still
        ' give "site".
        Reg.SaveSettingDB("TestSiteWide", "user 7's", 0, 0, 7, True, False, Db, False)
        Assert.Equal("user 7's", Db.SQLScalar("SELECT Value FROM Registry WHERE UserID = 7 AND Name = 'TestSiteWide'"))

        ' The safe save writes only when the prior value given equals the stored one, so this call
        ' leaves "site" and the one below writes "changed".
        Reg.SaveSettingDBSafe("TestSiteWide", "changed", "not the stored value", Db, True)
        Assert.Equal("site", Reg.GetSettingDBSafe("TestSiteWide", "", Db))
        Assert.Equal("site", Reg.GetSettingDB("TestSiteWide", "", Db))
        Reg.SaveSettingDBSafe("TestSiteWide", "changed", "site", Db, False)
        Assert.Equal("changed", Reg.GetSettingDBSafe("TestSiteWide", "", Db))
    End Sub

    <Fact>
    Public Sub FinalizedOrderIsStampedInBothDatabasesAndAdvancesTheReceiptNumber()
        ' Finalizing moves the receipt number on by one, both in Options and in the backup
        ' registry, and the rows keep the old number; that is why SoldReceipt subtracts one.
        Dim receipt As Integer = Options.CurrentReceiptNumber
        Dim o As New Order(Resident)
        Assert.Equal(Order.OrderMessage.Success, o.ScanItem(Soap, 2))
        Assert.Equal(Order.OrderMessage.OrderFinalized, o.ScanItem(Options.FinalizeBarcode, 1))

        Assert.Equal(receipt + 1, Options.CurrentReceiptNumber)
        Assert.Equal(CStr(receipt + 1), BackupReg.GetSettingDB("CurrentReceiptNumber", "", TxnBackupDb, False))
        For Each d As Database In {Db, TxnBackupDb}
            ' Each database holds exactly one row for the receipt: 2 soaps at 150, tax rate 7000,
            ' finalized within the minute, not yet synced.
            Dim r As SqlCeDataReader = d.GetReader("SELECT Qty, ResidentPrice, TaxRate, DateFinalized, IsSynced FROM Transactions WHERE ReceiptNumber = " & receipt)
            Assert.True(r.Read())
            Assert.Equal(2, r("Qty"))
            Assert.Equal(150, r("ResidentPrice"))
            Assert.Equal(7000, r("TaxRate"))
            Assert.True(Date.Now.Subtract(CDate(r("DateFinalized"))).TotalMinutes < 1)
            Assert.Equal(False, r("IsSynced"))
            Assert.False(r.Read())
            r.Close()
        Next

        ' An order left open, its rows not yet stamped, is loaded back.
        Db.SqlNonQuery("INSERT INTO Transactions (TransactionID, UserID, ProductID, EntityID, Qty, ResidentPrice, TaxRate, IsSynced, ReceiptNumber) VALUES (9100, 1, 1, 1, 2, 150, 7000, 0, 900)")
        ' The row has no DateFinalized, so LoadNonFinalizedOrder rebuilds a line of 2 soaps from
        ' it. Finally deletes the row so later orders cannot load it.
        Try
            Dim reopened As New Order(Resident)
            Assert.Equal(Order.OrderMessage.OldOrderLoaded, reopened.LoadNonFinalizedOrder(""))
            Assert.Equal(2, CType(reopened.OrderHash(Soap), OrderLineItem).Qty)
        Finally
            Db.SqlNonQuery("DELETE FROM Transactions WHERE TransactionID = 9100")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteOldTransactionsRemovesOnlySyncedRowsOlderThanTheThreshold()
        ' With a 30-day threshold, 9001 (synced, 40 days old) goes. 9002 (synced, 10 days) and
        ' 9003 (unsynced, 40 days) stay. Receipt number 900 marks all three for cleanup.
        Options.TransactionKeepThreshold = "30"
        Dim rows = {New Object() {9001, 1, Date.Now.AddDays(-40)}, New Object() {9002, 1, Date.Now.AddDays(-10)}, New Object() {9003, 0, Date.Now.AddDays(-40)}}
        For Each row In rows
            Db.SqlNonQuery("INSERT INTO Transactions (TransactionID, UserID, ProductID, EntityID, Qty, ResidentPrice, TaxRate, IsSynced, DateFinalized, ReceiptNumber) VALUES (" & row(0) & ", 1, 1, 1, 1, 100, 0, " & row(1) & ", '" & CStr(row(2)) & "', 900)")
        Next
        Db.DeleteOldTransactions()
        Assert.Equal(0, Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE TransactionID = 9001"))
        Assert.Equal(2, Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE TransactionID IN (9002, 9003)"))
        Db.SqlNonQuery("DELETE FROM Transactions WHERE ReceiptNumber = 900")
    End Sub

    <Fact>
    Public Sub CorruptLocalDatabaseThatCannotBeCompactedGivesTheCorruptDatabaseError()
        ' The connection is closed first so the file can be copied and overwritten. Finally
        ' restores the file and reopens it for later tests.
        Db.CloseConnection()
        File.Copy(LocalDBPath, "lockdown.saved", True)
        File.WriteAllText(LocalDBPath, "These are not the pages of a database file.")
        Try
            ' Opening the overwritten file must fail with native error 25017.
            Dim ex = Assert.Throws(Of SqlCeException)(Sub() Db.OpenConnection())
            Assert.Equal(25017, ex.NativeError)
        Finally
            File.Copy("lockdown.saved", LocalDBPath, True)
            Db.OpenConnection()
        End Try
    End Sub
End Class
