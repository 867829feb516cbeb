' Runs station startup only when no other instance is running. It hides the taskbar and reconciles
' the local database with its transaction backup. It gets the SQL password, asking for it and
' storing it encrypted on first run, then loads globals and forces server and database setup. Next
' it connects to the remote database, prunes old transactions, and shows login and then the main
' form. Failures are sorted by their base exception: two SQL CE native errors swap the local
' database for the backup, and other errors only show messages. Cleanup and taskbar restore follow
' the Try block.
Imports System.IO

Module start

    Sub main()
        Dim objLogin As New frmLogin

        Dim objMain As frmMain

        ' When another instance is running, the whole startup is skipped, including the taskbar
        ' hide and its later restore.
        If Not SystemHooks.IsInstanceRunning Then
            Try
                ' A failure to hide the taskbar is swallowed so startup can go on.
                SystemHooks.HideTaskbar()
            Catch ex As Exception
            End Try

            Try
                ' Both File.Exists calls always run because And does not short-circuit. If the
                ' local DB is missing but a backup exists, the backup is copied into place.
                If Not File.Exists(Globals.LocalDBPath) And File.Exists(Globals.TransactionBackupPath) Then
                    File.Copy(Globals.TransactionBackupPath, Globals.LocalDBPath)
                End If

                ' After the copy above both files exist, so at most one of these two branches runs
                ' on a start.
                If File.Exists(Globals.LocalDBPath) And Not File.Exists(Globals.TransactionBackupPath) Then
                    Globals.RestoreBackup()
                End If

                'Request the SQL Server Password from the admin once and store it for later use
                Dim SQLPwd As String = Nothing
                ' A missing password file marks a first run.
                If Not System.IO.File.Exists("\Flash Disk\config.ini") Then
                    Dim frmConfigPW As New frmStationConfig
                    Dim Writer As StreamWriter

                    frmConfigPW.ShowDialog()

                    ' With a blank entry no file is written and SQLPwd stays Nothing, so this
                    ' dialog comes back on the next start.
                    If frmConfigPW.txtSQLPassword.Text.Trim.Length > 0 Then
                        SQLPwd = frmConfigPW.txtSQLPassword.Text.Trim
                        Writer = New IO.StreamWriter("\Flash Disk\config.ini", False)
                        Writer.Write(Encryption.Encrypt(frmConfigPW.txtSQLPassword.Text.Trim, "ENCRYPTION_KEY_PLACEHOLDER"))
                        Writer.Close()
                    End If
                Else
                    Dim Reader As StreamReader
                    Reader = New IO.StreamReader("\Flash Disk\config.ini")
                    Try
                        ' Only the first line is decrypted, and it must have been written by the
                        ' encrypt call above with the same key.
                        SQLPwd = Encryption.Decrypt(Reader.ReadLine, "ENCRYPTION_KEY_PLACEHOLDER")
                    Finally
                        Reader.Close()
                    End Try
                End If

                'Load Global variables from the local DB files
                Globals.InitializeGlobals(SQLPwd)

                'Configure The Station
                Dim objBlank As New frmBlank
                objBlank.Show()

                Dim frmServerConfig As frmConfig
                ' Cancel is hidden, so this loop only ends once a non-blank server name has been
                ' saved.
                Do While Globals.Options.SQLServerName.Trim = ""
                    frmServerConfig = New frmConfig
                    frmServerConfig.Message = "Please Enter Server Name"
                    frmServerConfig.btnChangeDB.Visible = False
                    frmServerConfig.btnMore.Visible = False
                    frmServerConfig.btnCancel.Visible = False
                    frmServerConfig.lblLockdownDB.Visible = False
                    frmServerConfig.lblHandheldCode.Visible = False
                    frmServerConfig.lblWirelessWait.Visible = False
                    frmServerConfig.lblSeconds.Visible = False
                    frmServerConfig.txtHandheldCode.Visible = False
                    frmServerConfig.txtLockdownDBName.Visible = False
                    frmServerConfig.txtWirelessWaitTime.Visible = False
                    frmServerConfig.ShowDialog()
                Loop

                ' The value "-1" opens initial database setup. If it is still "-1" afterwards,
                ' every remote step is skipped and startup goes straight to cleanup.
                If Globals.Options.LockdownDB.Trim = "-1" Then
                    Dim frmDBOptions As New frmDatabaseOptions
                    frmDBOptions.InitialSetup = True
                    frmDBOptions.ShowDialog()
                End If


                If Not Globals.Options.LockdownDB.Trim = "-1" Then
                    Globals.InitializeRemoteDB(SQLPwd)

                    ' CInt throws on a non-numeric brightness, and that lands in the generic
                    ' "System Error" branch.
                    IxroVex.Backlight.BacklightControl.DisplayBacklightIntensity = CInt(Globals.Options.ScreenBrightness)

                    'Db was on line. Clean up any old transactions
                    'to free space in the local DB
                    Globals.Db.DeleteOldTransactions()

                    ' The local DB and the transaction backup are each pruned separately.
                    Globals.TxnBackupDb.DeleteOldTransactions()

                    If Globals.Options.AutoWirelessDisable = 1 Then
                        Globals.DisableWireless()
                    End If

                    ' The main form is shown only when login leaves a positive UserID.
                    objLogin.ShowDialog()

                    'Start up main form
                    If Globals.UserID > 0 Then
                        objMain = New frmMain()

                        ' A non-admin only gets a warning here, so the recheck below fails and the
                        ' main form is not shown.
                        If Not Globals.IsNumeric(Globals.Options.HandheldCode) Then
                            If Not Globals.IsAdmin Then
                                MessageBox.Show("An Administrator must set the handheld code before use.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                            Else
                                Dim configform As New frmConfig
                                configform.Message = "Set Handheld Code"
                                configform.ShowDialog()
                            End If
                        End If

                        ' This is checked again because an admin may close the config form without
                        ' setting a numeric code.
                        If Globals.IsNumeric(Globals.Options.HandheldCode) Then

                            objMain.ShowDialog()

                        End If

                    End If

                End If

            Catch ex As Exception

                ' Errors are sorted by the innermost exception, so wrapped SQL errors are still
                ' recognised.
                If TypeOf ex.GetBaseException Is System.Data.SqlServerCe.SqlCeException Then
                    ' Only these two native codes start a restore; every other SQL CE error goes
                    ' to ShowErrors.
                    If CType(ex.GetBaseException, System.Data.SqlServerCe.SqlCeException).NativeError = 25017 _
                        Or CType(ex.GetBaseException, System.Data.SqlServerCe.SqlCeException).NativeError = 28550 Then
                        MessageBox.Show("Corrupt Database.  Attempting to restore Transactions from backup")
                        Try
                            ' A restore failure is reported and not rethrown, so cleanup still
                            ' runs.
                            RestoreTransactions()
                            MessageBox.Show("Transactions Restored")
                        Catch exc As Exception
                            MessageBox.Show("Transaction Restore Failed. Message: " & exc.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                        End Try
                    Else
                        Database.ShowErrors(CType(ex.GetBaseException, System.Data.SqlServerCe.SqlCeException))
                    End If
                ElseIf TypeOf ex.GetBaseException Is System.Data.SqlClient.SqlException Then
                    ' Only the first entry of the Errors collection is shown.
                    MessageBox.Show("Error connecting to Lockdown." & vbCrLf & CType(ex.GetBaseException, System.Data.SqlClient.SqlException).Errors(0).ToString())
                Else
                    MessageBox.Show("System Error" & vbCrLf & ex.GetBaseException.Message)
                End If

            End Try

            ' This runs both after a normal exit and after an exception that the handler above has
            ' dealt with.
            Globals.CleanupGlobals()

            'Showing the taskbar
            SystemHooks.ShowTaskbar()
        End If


    End Sub

    Private Sub RestoreTransactions()
        ' File.Move throws if CorruptDbPath already exists. In that case the copy never runs and
        ' the damaged local DB stays where it is.
        File.Move(Globals.LocalDBPath, Globals.CorruptDbPath)
        File.Copy(Globals.TransactionBackupPath, Globals.LocalDBPath)
    End Sub
End Module
