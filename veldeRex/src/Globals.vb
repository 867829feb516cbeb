Imports IxroVex.Power
Imports IxroVex.Peripherals
Imports IxroVex.Backlight
Imports IxroVex.Sound
Imports IxroVex.Sound.Beeper
Imports System.IO
''' <summary>
''' Shared application state: file paths, the primary and transaction-backup databases with their
''' settings registries, device handles, and product and price caches. InitializeGlobals must run
''' first, because TransactionID, the caches and the timer Tick read Db, Reg and Options.
''' </summary>
Public Class Globals

    Public Shared Options As UserOptions


    ''' <summary>
    ''' Device file-system paths for the primary database, its backup copy, the transaction backup,
    ''' and where corrupt files are moved.
    ''' </summary>
    Public Shared LocalDBPath As String = "\flash disk\lockdown.sdf"
    Public Shared LocalDBBackupPath As String = "\lockdownbackup.sdf"
    Public Shared TransactionBackupPath As String = "\flash disk\TxnBackup.sdf"
    Public Shared TransactionCorruptPath As String = "\flash disk\TxnBackupCorrupt.sdf"
    Public Shared CorruptDbPath As String = "\flash disk\corrupt.sdf"
    Public Shared ConfigPath As String = "\flash disk\config.ini"
    Public Shared ConfigBackupPath As String = "\flash disk\config.bak"

    Public Shared Db As Database
    Public Shared TxnBackupDb As Database
    Public Shared RemoteDB As RemoteDatabase
    Public Shared Reg As Registry
    Public Shared BackupReg As Registry

    Public Shared UserID As Integer
    Public Shared UserName As String

    Public Shared PowerManager As New PowerManagement
    Public Shared IsAdmin As Boolean = False
    Public Shared Peripheral As New Peripherals
    Public Shared Screen As New BacklightControl
    Private Shared ScreenTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Keyed by UPC string, holding Product objects; rebuilt by LoadProducts.
    ''' </summary>
    Public Shared ProductHash As New Hashtable
    Public Shared dsRestrictions As New DataSet
    ''' <summary>
    ''' Maps a price list ID to a Hashtable of ProductID to ProductPrice; rebuilt by LoadPricing.
    ''' </summary>
    Private Shared PriceListsHash As New Hashtable
    
    Public Shared ReadOnly Property PriceListHash(ByVal PriceListID As Integer) As Hashtable
        Get
            ' A Hashtable indexer returns Nothing for a missing key, so an unknown price list ID
            ' gives Nothing rather than an error.
            Return PriceListsHash(PriceListID)
        End Get
    End Property

    Public Shared Property TransactionID() As Integer
        Get
            If Not Reg Is Nothing Then
                ' Read only from the primary database, although every write goes to both.
                Return CInt(Reg.GetSettingDB("TransactionID", "", Db, False))
            Else
                ' -1 means the registry is not yet built, before InitializeGlobals reaches that
                ' step.
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Writes the counter into both databases so the transaction backup tracks the same ID;
            ' throws if either registry is missing.
            If Not Reg Is Nothing And Not BackupReg Is Nothing Then
                Reg.SaveSettingDB("TransactionID", CStr(Value), 0, 0, 0, True, True, Db, True, "")
                BackupReg.SaveSettingDB("TransactionID", CStr(Value), 0, 0, 0, True, True, TxnBackupDb, True, "")
            Else
                Throw New Exception("Registry not initialized")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order matters: timer, Options, primary database, transaction backup with corruption
    ''' recovery, registries, version check and upgrade, then the caches. LoadPricing must follow
    ''' the upgrade because ProductPricing is created in step 5.
    ''' </summary>
    Public Shared Function InitializeGlobals(ByVal SQLPassword As String)

        'Add event handlers
        ScreenTimer.Interval = 20000
        ' Every 20 seconds Tick pulls the backlight back down to the configured brightness.
        AddHandler ScreenTimer.Tick, AddressOf Tick
        ScreenTimer.Enabled = True

        '/ Set UserOptions class instance to contain options
        Options = New UserOptions()

        '/ Set global database instance to point to the local database
        Db = Database.GetInstance(LocalDBPath)
        Db.SQLPassword = SQLPassword

        Try
            '/ Set backup transactions database instance to point to the transaction database
            TxnBackupDb = Database.GetBackupInstance(TransactionBackupPath)
            TxnBackupDb.SQLPassword = SQLPassword
        Catch ex As SqlServerCe.SqlCeException
            ' For these two native error codes it warns about a corrupt backup and moves the file
            ' aside. It then rebuilds the backup from the primary only if the primary connects;
            ' other SQL CE errors are rethrown.
            If ex.NativeError = 28550 Or ex.NativeError = 25017 Then
                MessageBox.Show("Transaction Backup is corrupt. ", "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                File.Move(TransactionBackupPath, TransactionCorruptPath)

                If Db.TestConnection = True Then
                    RestoreBackup()
                End If
            Else
                Throw ex
            End If

        Catch ex As Exception
            ' Other exceptions are recognised only by this exact message text; in that case the
            ' backup is moved aside and rebuilt without first testing the primary connection.
            If ex.Message = ("CONTACT TECH SUPPORT" & vbCrLf & "CORRUPT DATABASE") Then
                File.Move(TransactionBackupPath, TransactionCorruptPath)
                RestoreBackup()
            Else
                Throw
            End If
        End Try

        '/ Set the global settings.'
        Reg = New Registry(Db, 0, 0, 0)
        ' Built after the Try, so it wraps whichever TxnBackupDb instance RestoreBackup may have
        ' just created.
        BackupReg = New Registry(TxnBackupDb, 0, 0, 0)

        '/ Check the version of the database and upgrade if necessary.
        Dim objDbUpgrade As New DatabaseUpgrade
        ' Can throw if the stored version is newer than this build supports or an upgrade step
        ' fails, which aborts initialisation before the caches load.
        objDbUpgrade.CheckDatabaseVersion(Db, Reg)

        '/ Load pricelists after upgrade. This is needed to have the QueryProduct function work properly.
        Call LoadProducts()
        Call LoadPricing()

        '/ Initialize Restrictions Dataset
        Db.FillRestrictions(dsRestrictions)

    End Function

    ''' <summary>
    ''' Needs Options, so it can only run after InitializeGlobals; the server name and database
    ''' suffix come from the user options.
    ''' </summary>
    Public Shared Sub InitializeRemoteDB(ByVal SQLPassword As String)

        '/ Set RemoteDatabase class instance to contain connection string to the 
        '/  remote database.
        RemoteDB = New RemoteDatabase("packet size=4096;user id=sa;data source=""" _
        & Options.SQLServerName & "\pridelor"";persist security info=False;initial catalog=TFSiteDB" _
        & Options.LockdownDB & ";User ID=sa;Password=" & SQLPassword & ";")
    End Sub

    Public Shared Sub EnableWireless()
        '/ Enables the Wireless adapter.
        If Peripherals.GetPowerState("PCMCIA Slot0") = 0 Then
            Peripherals.SetPowerState("PCMCIA Slot0", 1)
            ' WirelessWaitTime is in seconds; for example "1.5" becomes a 1500 ms pause while the
            ' adapter powers up. Nothing waits when the slot was already on.
            Threading.Thread.Sleep(CInt(CDbl(Options.WirelessWaitTime) * 1000))
        End If
    End Sub

    Public Shared Sub DisableWireless()
        '/ Disables the Wireless adapter, if enabled.
        If Peripherals.GetPowerState("PCMCIA Slot0") = 1 Then
            ' Only switches the slot off when it reports powered on (1).
            Peripherals.SetPowerState("PCMCIA Slot0", 0)
        End If
    End Sub

    Public Shared Sub CleanupGlobals()
        '/ Dispose of Globals class objects.
        PowerManager.Dispose()
        ' Cleanup leaves the wireless slot powered on.
        EnableWireless()
        Peripheral.Dispose()
        ScreenTimer.Dispose()

    End Sub

    Public Shared Sub LoadProducts()
        Dim objProduct As Product

        Dim Reader As SqlServerCe.SqlCeDataReader
        Dim sSQL As String
        ' One row per active product per UPC, so a product with several UPCs gets several entries.
        ' A repeated UPC makes Add throw, ending the load after the reader is closed.
        sSQL = "SELECT * FROM products INNER JOIN productUPCs ON products.productID = productUPCs.productID WHERE products.isactive = 1"
        ProductHash.Clear()
        Try
            Reader = Db.GetReader(sSQL)
            While Reader.Read
                ' The price argument is 0 here; prices come from the price lists built by
                ' LoadPricing.
                objProduct = New Product(CStr(Reader.Item("TinyDescription")), 0, CStr(Reader.Item("UPC")), CInt(Reader.Item("TaxRate")), CInt(Reader.Item("ProductID")))

                ProductHash.Add(objProduct.Upc, objProduct)
            End While
        Finally
            ' Reader is still Nothing if GetReader threw, so the check avoids a second exception
            ' in Finally.
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
        End Try
    End Sub

    Public Shared Sub LoadPricing()
        Dim Reader As SqlServerCe.SqlCeDataReader
        Dim sSQL As String
        sSQL = "SELECT DISTINCT PriceListID FROM ProductPricing"

        PriceListsHash.Clear()

        ' A first pass collects the distinct IDs so every inner table exists before the second
        ' pass adds rows to it.
        Dim al As New ArrayList

        Try
            Reader = Db.GetReader(sSQL)

            While Reader.Read
                al.Add(CInt(Reader("PriceListID")))
            End While

            ' The first reader is closed before the variable is reused, since Finally only sees
            ' the second one.
            Reader.Close()

            For Each PriceListID As Integer In al
                PriceListsHash.Add(PriceListID, New Hashtable)
            Next

            sSQL = "SELECT * FROM ProductPricing"
            Dim ProductPrice As ProductPrice
            Reader = Db.GetReader(sSQL)
            While Reader.Read
                ProductPrice = New ProductPrice( _
                CInt(Reader("ProductID")), _
                CInt(Reader("PriceListID")), _
                CInt(Reader("ResidentPrice")), _
                CInt(Reader("IsTaxable")), _
                CInt(Reader("TaxRate")) _
                )

                ' A ProductID repeated within one price list makes Add throw.
                PriceListHash(ProductPrice.PriceListID).Add(ProductPrice.ProductID, ProductPrice)
            End While

        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
        End Try
    End Sub

    Public Shared Function MoneyRounding(ByVal Input As Double) As Double
        Dim Result As Double
        ' Amounts are in cents: divide by 100, format to two decimals as currency without grouping
        ' or parentheses, parse back in the current culture, and multiply by 100. Example: 1234.56
        ' becomes 12.3456, then 12.35, then 1235.
        Result = CDbl(FormatCurrency(Input / 100, 2, TriState.True, TriState.False, TriState.False)) * 100
        Return Result
    End Function

    Public Shared Function CalculateTax(ByVal price As Integer, ByVal qty As Integer, ByVal rate As Integer) As Double
        ' The product price*qty*rate is computed in Integer before the division, so it must fit in
        ' Integer or an OverflowException occurs. Example: 250*2*8250/100000 = 41.25, which rounds
        ' to 41.
        Return MoneyRounding(price * qty * rate / 100000)
    End Function


    Public Shared Function IsNumeric(ByVal str As String) As Boolean
        Dim ret As Boolean = False

        Try
            Dim reg As Text.RegularExpressions.Regex
            ' \d+ finds the first run of digits; the string counts as numeric only if that run
            ' covers all of it, so "123" passes and "12a" fails.
            reg = New Text.RegularExpressions.Regex("\d+")
            Dim match As Text.RegularExpressions.Match
            match = reg.Match(str)

            If match.Success And match.Length = str.Length Then
                ret = True
            Else
                ret = False
            End If

        Catch Ex As Exception

        End Try

        ' A Nothing input makes Match throw, and the empty Catch turns that into False.
        Return ret
    End Function

    Public Shared Function EscapeQuotes(ByVal Str As String) As String
        ' Doubles single quotes so the value can sit inside a single-quoted SQL literal.
        Str = Str.Replace("'", "''")
        Return Str
    End Function


    ''' <summary>
    ''' Rebuilds the transaction backup from a copy of the primary database, then deletes the
    ''' master-data rows with positive IDs from that copy. File.Copy does not overwrite, so the old
    ''' backup file must already be moved away, as InitializeGlobals does first.
    ''' </summary>
    Public Shared Sub RestoreBackup()

        If Not Db Is Nothing Then
            If Db.TestConnection = True Then
                ' The primary connection is closed so its file can be copied.
                Db.CloseConnection()
            End If
        End If

        File.Copy(LocalDBPath, TransactionBackupPath)
        TxnBackupDb = Database.GetBackupInstance(TransactionBackupPath)

        'Truncating transactions to make room for more in case it goes into lockdown again.
        TxnBackupDb.SqlNonQuery("DELETE FROM Entities WHERE EntityID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM ProductGroups WHERE GroupID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM Products WHERE ProductID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM ProductUPCs WHERE ProductID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM ProductGroups WHERE GroupID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM RestrictionAssignments WHERE RestrictionAssignmentID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM RestrictionLimits WHERE RestrictionLimitID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM RestrictionRules WHERE RestrictionRuleID > 0")
        TxnBackupDb.SqlNonQuery("DELETE FROM Restrictions WHERE RestrictionID > 0")

        ' Compacting reclaims the space freed by the deletes.
        TxnBackupDb.CompactDatabase()

        If Not Db Is Nothing Then
            ' The primary is reopened whenever it exists, even if its connection was not open on
            ' entry.
            Db.OpenConnection()
        End If

    End Sub

    Private Shared Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Only lowers brightness above the configured level; dimmer settings are left alone.
        If BacklightControl.DisplayBacklightIntensity > CDbl(Options.ScreenBrightness) Then
            BacklightControl.DisplayBacklightIntensity = CInt(Options.ScreenBrightness)
        End If
    End Sub


    Public Shared Sub BadBeep()
        Sound.PlayWaveFile("\Windows\BeepScanError.wav")
    End Sub

    Public Shared Sub GoodBeep()
        Sound.PlayWaveFile("\Windows\BeepScanGood.wav")
    End Sub

    Public Shared Sub DoubleBeep()
        Sound.PlayWaveFile("\Windows\BeepScanGood.wav")
    End Sub

    Public Shared Sub AttentionBeep()
        'Changing this over so the Manager will be able to get sound alerts.

        Beeper.PlayTone(250, 500, 100)
        ' Five identical tones are played one after another.
        Beeper.PlayTone(250, 500, 100)
        Beeper.PlayTone(250, 500, 100)
        Beeper.PlayTone(250, 500, 100)
        Beeper.PlayTone(250, 500, 100)
    End Sub

    Public Shared Function GetCurrentVersion() As String
        Dim objExecuting As System.Reflection.Assembly
        Dim iRevision, iMinor, iMajor As Integer

        objExecuting = System.Reflection.Assembly.GetExecutingAssembly()
        iMajor = objExecuting.GetName.Version.Major
        iMinor = objExecuting.GetName.Version.Minor
        ' The third part of the string is the assembly's Build number, so version 2.1.7.x gives
        ' "V2.1.7".
        iRevision = objExecuting.GetName.Version.Build


        Return "V" & iMajor.ToString & "." & iMinor.ToString & "." & iRevision.ToString
    End Function
End Class
