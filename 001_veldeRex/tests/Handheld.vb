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

    ''' <summary>A connection to a catalog of the site's server, as the program opens them.</summary>
    Friend Function Site(ByVal Catalog As String) As RemoteDatabase
        Dim r As New RemoteDatabase("data source=""localhost\pridelor"";initial catalog=" & Catalog & ";User ID=sa;Password=" & Password & ";")
        r.OpenConnection()
        Return r
    End Function

    ''' <summary>The printer on port 3, whose device file receives what is printed; emptied.</summary>
    Friend Function Printer() As String
        File.WriteAllText("COM3", "")
        Options.CurrentPrinter = "3"
        Return "COM3"
    End Function
End Module
