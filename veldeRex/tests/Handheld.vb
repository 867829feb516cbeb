''' <summary>
''' The program's start as start.vb makes it, once per test run, in the working folder: the local
''' databases, the registry, and the site's server (the stand-in that test.sh starts).
''' </summary>
Friend Module Handheld
    Friend ReadOnly Password As String = If(Environment.GetEnvironmentVariable("LOCKDOWN_PASSWORD"), "lockdown")
    Friend Const Soap As String = "012345678905"
    Friend Const Resident As Integer = 1
    Private _started As Boolean

    Friend Sub Start()
        If _started Then Return
        Globals.InitializeGlobals(Password)
        Globals.Options.SQLServerName = "localhost"
        Globals.Options.LockdownDB = "1"
        Globals.Options.HandheldCode = "12"
        Globals.Options.WirelessWaitTime = "0"
        Globals.InitializeRemoteDB(Password)
        ' As a login leaves them.
        Globals.UserID = 1
        Globals.UserName = "ADMIN"
        _started = True
        Sync()
    End Sub

    ''' <summary>A full sync's receiving steps, as Synchronizer.Synchronize runs them.</summary>
    Friend Sub Sync()
        Db.UpdateTablesFromLockdown()
        dsRestrictions.Clear()
        Db.FillRestrictions(dsRestrictions)
        LoadProducts()
        LoadPricing()
    End Sub

    ''' <summary>The connection string of a catalog of the site's server, as the program writes them.</summary>
    Friend Function ConnectionString(ByVal Catalog As String) As String
        Return "data source=""localhost\pridelor"";initial catalog=" & Catalog & ";User ID=sa;Password=" & Password & ";"
    End Function

    ''' <summary>An open connection to a catalog of the site's server.</summary>
    Friend Function Site(ByVal Catalog As String) As RemoteDatabase
        Dim r As New RemoteDatabase(ConnectionString(Catalog))
        r.OpenConnection()
        Return r
    End Function

    ''' <summary>Sells Qty soaps to the resident and finalizes the order; gives its receipt number.</summary>
    Friend Function SoldReceipt(ByVal Qty As Integer) As Integer
        Dim o As New Order(Resident)
        o.ScanItem(Soap, Qty)
        o.FinalizeOrder()
        Return Options.CurrentReceiptNumber - 1
    End Function

    ''' <summary>The printer on port 3, whose device file receives what is printed; emptied.</summary>
    Friend Function Printer() As String
        File.WriteAllText("COM3", "")
        Options.CurrentPrinter = "3"
        Return "COM3"
    End Function
End Module

''' <summary>A person at the handheld: scans fed to the scanner's pipe, and a screen left to run.</summary>
Friend Module Person
    ''' <summary>The test's thread becomes a UI thread, as the program's is: scan events come to it.</summary>
    Friend Sub AtTheHandheld()
        Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext())
    End Sub

    Friend Sub Scan(ByVal Barcode As String)
        Dim wait As Stopwatch = Stopwatch.StartNew()
        While Not File.Exists("SCN1") And wait.ElapsedMilliseconds < 5000
            Windows.Forms.Application.DoEvents()
        End While
        Using pipe As New StreamWriter(New FileStream("SCN1", FileMode.Open, FileAccess.Write))
            pipe.WriteLine(Barcode)
        End Using
        ' Down, the barcode, and Up after the trigger's release.
        WaitUntil(Function() False, 600)
    End Sub

    ''' <summary>Lets the screens run until the condition holds or the time is up.</summary>
    Friend Function WaitUntil(ByVal Condition As Func(Of Boolean), Optional ByVal Milliseconds As Integer = 5000) As Boolean
        Dim wait As Stopwatch = Stopwatch.StartNew()
        Do
            Windows.Forms.Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(10)
        Loop While wait.ElapsedMilliseconds < Milliseconds
        Return Condition()
    End Function

    Friend Function Printed() As String
        Return File.ReadAllText("COM3")
    End Function

    Friend Function DeviceLog() As String
        Return If(File.Exists("device.log"), File.ReadAllText("device.log"), "")
    End Function
End Module
