<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The local databases (SQL Server CE's stand-in) through the program's own classes.</summary>
Public Class LocalDatabaseTests
    Public Sub New()
        Handheld.Start()
    End Sub

    <Fact>
    Public Sub NewDatabaseGetsItsTablesCountersAndVersion6()
        For Each d As Database In {Db, TxnBackupDb}
            Assert.Equal("6", Reg.GetSettingDB("DBVersion", "0", d, False))
            Assert.True(CInt(Reg.GetSettingDB("TransactionID", "0", d, False)) >= 1)
            Assert.Equal(0, d.SQLScalar("SELECT COUNT(*) FROM Printers"))
            Assert.Equal(0, d.SQLScalar("SELECT COUNT(*) FROM Entities WHERE TotalOrders <> 0"))
        Next
    End Sub
End Class
