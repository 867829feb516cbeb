''' <summary>
''' The program's start as start.vb makes it, once per test run, in the working folder: the local
''' databases, the registry, and the site's server (the stand-in that test.sh starts).
''' </summary>
Friend Module Handheld
    Friend ReadOnly Password As String = If(Environment.GetEnvironmentVariable("LOCKDOWN_PASSWORD"), "lockdown")
    Private _started As Boolean

    Friend Sub Start()
        If _started Then Return
        Globals.InitializeGlobals(Password)
        Globals.Options.SQLServerName = "localhost"
        Globals.Options.LockdownDB = "1"
        Globals.Options.HandheldCode = "12"
        Globals.InitializeRemoteDB(Password)
        _started = True
    End Sub
End Module
