' Checks that the server name resolves, then sends local transactions and optionally pulls fresh
' data, reporting progress and outcome through events. CheckConnection can switch on wireless
' first and tries name resolution up to three times. Both sync methods call it and stop with
' SyncFailed if the host was never found. _hostfound is shared across calls. Everything runs on
' the caller's thread, and the retries block it with sleeps.
Imports System.Net
Public Class Synchronizer

    Public Event StatusChanged(ByVal Message As String)
    Public Event SyncComplete(ByVal Message As String)
    Public Event SyncFailed(ByVal Message As String)

    ''' <summary>
    ''' Once set to True it is never reset, so later calls skip the lookup entirely.
    ''' </summary>
    Private _hostfound As Boolean = False
    Public Sub CheckConnection()
        If Options.AutoWirelessDisable = 1 Then
            RaiseEvent StatusChanged("Enabling Wireless Network")
            EnableWireless()
        End If
        Dim attempts As Integer = 0
        ' A maximum of 3 failed attempts with a 5-second sleep after each, which blocks for about
        ' 15 seconds before giving up.
        While Not _hostfound And attempts < 3
            Try
                ' Only name resolution is tested. This throws on failure but does not prove the
                ' database server is reachable.
                Dns.GetHostByName(Options.SQLServerName)
                _hostfound = True
                RaiseEvent StatusChanged("Connected to " & Options.SQLServerName)
            Catch ex As Exception
                RaiseEvent StatusChanged("Could not connect to " & Options.SQLServerName & "...retry")
                attempts += 1
                System.Threading.Thread.Sleep(5000)
            End Try
        End While
    End Sub

    Public Sub SynchronizeTransactions()
        CheckConnection()
        If _hostfound Then
            Try
                Dim start As Date = Date.Now
                RaiseEvent StatusChanged("Synchronizing with Lockdown" & vbCrLf & "SendingTransactions")
                ' Only sends local transactions. Synchronize does this and also pulls data.
                Db.SynchronizeTransactions()
                RaiseEvent SyncComplete("Sync completed in " & Date.Now.Subtract(start).TotalSeconds & " seconds.")
            Catch ex As Exception
                ' The first error is reported. For SqlCeException the HRESULT is added in hex.
                If TypeOf ex Is SqlServerCe.SqlCeException Then
                    RaiseEvent SyncFailed("Sync to Lockdown Failed: " & CType(ex, SqlServerCe.SqlCeException).Errors(0).ToString & "Error Code " & CType(ex, SqlServerCe.SqlCeException).HResult.ToString("X"))
                ElseIf TypeOf ex Is SqlClient.SqlException Then
                    RaiseEvent SyncFailed("Sync to Lockdown Failed: " & CType(ex, SqlClient.SqlException).Errors(0).ToString)
                Else
                    RaiseEvent SyncFailed("Sync to Lockdown Failed: " & ex.Message)
                End If
            End Try
        Else
            RaiseEvent SyncFailed("Sync to Lockdown Failed: Could not connect to host")
        End If
    End Sub

    Public Sub Synchronize()
        CheckConnection()
        If _hostfound Then
            Try
                Dim start As Date = Date.Now
                RaiseEvent StatusChanged("Synchronizing with Lockdown" & vbCrLf & "SendingTransactions")
                Db.SynchronizeTransactions()
                'Replicate Data From Remote Database
                RaiseEvent StatusChanged("Receiving updated data")
                Db.UpdateTablesFromLockdown()

                RaiseEvent StatusChanged("Receiving Restrictions")
                ' Clearing first removes rows from the previous sync, so the fill does not leave
                ' old rows next to the new ones.
                dsRestrictions.Clear()
                Db.FillRestrictions(dsRestrictions)

                ' Products and pricing are reloaded only after the tables have been refreshed
                ' above, so they see the new data.
                LoadProducts()
                LoadPricing()
                RaiseEvent SyncComplete("Sync completed in " & Date.Now.Subtract(start).TotalSeconds & " seconds.")
                ' Wireless is turned off only after a successful full sync. On failure, and in
                ' SynchronizeTransactions, it stays on.
                If Options.AutoWirelessDisable = 1 Then
                    DisableWireless()
                End If
            Catch ex As Exception
                If TypeOf ex Is SqlServerCe.SqlCeException Then
                    RaiseEvent SyncFailed("Sync to Lockdown Failed with SqlCEException: " & CType(ex, SqlServerCe.SqlCeException).Errors(0).ToString & "Error Code " & CType(ex, SqlServerCe.SqlCeException).HResult.ToString("X"))
                ElseIf TypeOf ex Is SqlClient.SqlException Then
                    RaiseEvent SyncFailed("Sync to Lockdown Failed with SqlException: " & CType(ex, SqlClient.SqlException).Errors(0).ToString)
                Else
                    RaiseEvent SyncFailed("Sync to Lockdown Failed: " & ex.GetType.ToString & " " & ex.Message)
                End If
            End Try
        Else
            RaiseEvent SyncFailed("Sync to Lockdown Failed: Could not connect to host")
        End If
    End Sub

End Class
