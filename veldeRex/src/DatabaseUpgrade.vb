Option Explicit On
Public Class DatabaseUpgrade
    ''' <summary>
    ''' Target schema version: CheckDatabaseVersion upgrades anything below it and throws for
    ''' anything above it, and Upgrade must have a step for every number up to it.
    ''' </summary>
    Private Const _iRequiredVersion As Long = 6
    Public Event UpgradeMessage(ByVal Message As String)
    Public Event UpgradeRestart()

    Public Function CheckDatabaseVersion(ByRef Database As Database, ByVal Registry As Registry) As Boolean
        Dim iVersion As Long
        Dim sVersion As String

        ' Reads the stored version from the given database's settings, defaulting to "0" so a
        ' database with no entry runs every step; CLng throws on text that isn't a number.
        sVersion = Registry.GetSettingDB("DBVersion", "0", Database, True)
        iVersion = CLng(sVersion)

        ' A negative version reaches no Return, so it ends at the throw below just as a version
        ' newer than _iRequiredVersion does.
        If iVersion < 0 Then
            ''''''''''An error occured when attempting to retrieve version number.

        ElseIf iVersion < _iRequiredVersion Then
            Upgrade(iVersion, Database, Registry)
            ' True tells the caller the schema was changed; False means it was already current.
            Return True
        ElseIf iVersion = _iRequiredVersion Then
            Return False
        End If

        Throw New System.ApplicationException("The software version is incompatible with the database version.  " _
        & "The software must be upgraded.")
    End Function

    ''' <summary>
    ''' Backs up the database, then opens transactions on both the given database and
    ''' Globals.TxnBackupDb and runs each needed step in ascending order. Both databases are
    ''' committed only after the last step; any exception rolls both back and rethrows the innermost
    ''' exception.
    ''' </summary>
    Public Function Upgrade(ByVal iCurrentVersion As Long, ByRef Database As Database, ByVal Registry As Registry)
        Dim bRestartRequired As Boolean
        Dim iUpgradeToVersion As Long
        Try
            ' Backup runs before any transaction is opened, so it captures the pre-upgrade state.
            Database.Backup()

            '/ Begin upgrade
            Database.BeginTransaction()
            Globals.TxnBackupDb.BeginTransaction()

            ' Must keep old conditions to allow for someone who upgrades many versions later

            iUpgradeToVersion = 1

            iUpgradeToVersion = 2
            ' Each step compares against the starting version, which never changes, so steps
            ' chain: a database at 3 skips steps 2 and 3 and runs 4, 5 and 6.
            If iCurrentVersion < iUpgradeToVersion Then
                ' The step methods write through Globals.Db and Globals.TxnBackupDb rather than
                ' the Database parameter, so they match it only when the caller passes Globals.Db,
                ' as InitializeGlobals does.
                Call UpgradeVersion2DataStructure()

                ' The new version number is written in both databases inside their open
                ' transactions, so it commits or rolls back together with that step's schema
                ' change.
                Registry.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Database, True)
                Globals.BackupReg.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Globals.TxnBackupDb, True)


            End If

            iUpgradeToVersion = 3
            If iCurrentVersion < iUpgradeToVersion Then
                Call UpgradeVersion3DataStructure()

                Registry.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Database, True)
                Globals.BackupReg.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Globals.TxnBackupDb, True)
            End If

            iUpgradeToVersion = 4
            If iCurrentVersion < iUpgradeToVersion Then
                Call UpgradeVersion4DataStructure()

                Registry.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Database, True)
                Globals.BackupReg.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Globals.TxnBackupDb, True)

            End If

            iUpgradeToVersion = 5
            If iCurrentVersion < iUpgradeToVersion Then
                Call UpgradeVersion5DataStructure()

                Registry.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Database, True)
                Globals.BackupReg.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Globals.TxnBackupDb, True)
            End If

            iUpgradeToVersion = 6
            ' Step 6 has no schema change; it only moves the stored version number to 6.
            If iCurrentVersion < iUpgradeToVersion Then

                Registry.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Database, True)
                Globals.BackupReg.SaveSettingDB("DBVersion", iUpgradeToVersion.ToString, Globals.TxnBackupDb, True)
            End If

            '/ End upgrade
            Database.CommitTransaction()
            Globals.TxnBackupDb.CommitTransaction()
            If bRestartRequired Then RaiseEvent UpgradeRestart()

        Catch ex As Exception
            ' Both transactions are undone, so neither database keeps a partial upgrade or a
            ' raised version number.
            Database.RollbackTransaction()
            Globals.TxnBackupDb.RollbackTransaction()
            Throw ex.GetBaseException
        End Try
    End Function

    Private Sub UpgradeVersion2DataStructure()
        Dim sSQL As String

        ' Every step sends identical SQL to both databases so the transaction backup keeps the
        ' same schema as the primary.
        sSQL = "CREATE TABLE Printers " & _
        "(Port integer PRIMARY KEY, Name nvarchar(10))"
        Call Globals.Db.SqlNonQuery(sSQL)
        Call Globals.TxnBackupDb.SqlNonQuery(sSQL)
    End Sub

    Private Sub UpgradeVersion3DataStructure()
        Dim sSQL As String

        sSQL = "CREATE INDEX DateFinalized On Transactions(DateFinalized)"
        Call Globals.Db.SqlNonQuery(sSQL)
        Call Globals.TxnBackupDb.SqlNonQuery(sSQL)

    End Sub

    Private Sub UpgradeVersion4DataStructure()
        Dim sSQL As String

        sSQL = "ALTER TABLE Entities ADD TotalOrders int NOT NULL DEFAULT 0"
        Call Globals.Db.SqlNonQuery(sSQL)
        Call Globals.TxnBackupDb.SqlNonQuery(sSQL)

    End Sub

    Private Sub UpgradeVersion5DataStructure()
        Dim sSQL As String

        ' SalePrice goes away; prices move into ProductPricing, one row per product per price
        ' list, which Globals.LoadPricing reads.
        sSQL = "ALTER TABLE Products DROP COLUMN SalePrice"
        Call Globals.Db.SqlNonQuery(sSQL)
        Call Globals.TxnBackupDb.SqlNonQuery(sSQL)

        sSQL = "CREATE TABLE ProductPricing " &
        "(PricingID integer PRIMARY KEY, PriceListID integer, ProductID integer, ResidentPrice integer, TaxRate integer, IsTaxable bit) "
        Globals.Db.SqlNonQuery(sSQL)
        Globals.TxnBackupDb.SqlNonQuery(sSQL)

        ' Gives each restriction a nullable link to a price list.
        sSQL = "ALTER TABLE Restrictions ADD PricelistID int"
        Globals.Db.SqlNonQuery(sSQL)
        Globals.TxnBackupDb.SqlNonQuery(sSQL)


    End Sub

End Class
