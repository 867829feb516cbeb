' Lets the user choose which active site database the application is locked to. On load it reads
' the active sites from the sites database into the combo box and into a name-to-SiteID table,
' then preselects the site stored in Globals.Options.LockdownDB. Saving writes the chosen name and
' SiteID back to Globals.Options and raises DatabaseSaved. Outside initial setup, it first
' synchronizes transactions, then clears the local Transactions table and synchronizes again. The
' sites connection is taken in the constructor and released when the form closes.
Imports System.Data.SqlClient

Public Class frmDatabaseOptions
    Inherits System.Windows.Forms.Form

    Public Event DatabaseSaved(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Maps each active site's trimmed name to its SiteID. It is filled at load and read by Save to
    ''' turn the combo selection back into an ID.
    ''' </summary>
    Private _Servers As New Hashtable
    ''' <summary>
    ''' When True, Save skips both sync prompts and the transaction deletion, and stores the
    ''' selection directly.
    ''' </summary>
    Private _InitialSetup As Boolean = False
    Dim SiteDB As RemoteDatabase

    Public Sub New()
        MyBase.New()

        ' The sites connection is taken before the form is built and held until the Closing
        ' handler releases it.
        SiteDB = Globals.Db.GetSitesDB

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Property InitialSetup() As Boolean
        Get
            Return _InitialSetup
        End Get
        Set(ByVal Value As Boolean)
            _InitialSetup = Value
        End Set
    End Property

    Private Sub frmDatabaseOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'If we have turned on the wireless, turn it back off after we ship out
        If Globals.Options.AutoWirelessDisable = 1 Then
            Globals.EnableWireless()
        End If

        Try
            Dim SQLStr As String
            Dim RS As SqlDataReader

            Dim LastSiteID As Integer = SiteDB.SQLScalar("SELECT MAX(SiteID) FROM Sites")
            SQLStr = "SELECT Name, SiteID FROM Sites WHERE IsActive = 1"
            RS = SiteDB.GetReader(SQLStr)
            ' Servers is sized by the highest SiteID so it can be indexed by SiteID directly. With
            ' a maximum of 7 it has slots 0 to 7, and site 7 lands at index 7.
            Dim Servers(LastSiteID) As String

            While RS.Read
                cmbDatabases.Items.Add(RS("Name"))
                Servers.SetValue(RS("Name"), RS("SiteID"))

                ' Hashtable.Add throws on a repeated key, so two active sites with the same
                ' trimmed name end in the error handler and the form closing.
                _Servers.Add(CStr(RS("Name")).Trim, RS("SiteID"))
            End While

            RS.Close()

            If IsNumeric(Globals.Options.LockdownDB) Then
                ' A value of -1 leaves the combo box with nothing preselected.
                If Globals.Options.LockdownDB <> -1 Then
                    cmbDatabases.SelectedItem = Servers(Globals.Options.LockdownDB)
                End If
            End If

        Catch ex As Exception

            ' For SQL errors, the first server error is appended to the full exception text.
            If TypeOf ex Is SqlException Then
                MessageBox.Show(ex.ToString & " " & CType(ex, SqlException).Errors(0).ToString, "Database Error", MessageBoxButtons.OK, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1)
            Else
                MessageBox.Show(ex.ToString, "Database Error", MessageBoxButtons.OK, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1)
            End If
            Me.Close()
            Me.Dispose()
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim Sync As Synchronizer
        Dim strSQL As String
        Dim Name As String

        If _InitialSetup = False Then
            ' No and Cancel both leave the current database unchanged.
            If MessageBox.Show("You must synchronize transactions before changing databases", "Confirm Sync", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                Try
                    Sync = New Synchronizer()
                    Sync.SynchronizeTransactions()
                    ' The selection is stored in the options before the local Transactions rows
                    ' are deleted and Synchronize runs. No or Cancel here leaves everything after
                    ' the first sync unchanged.
                    If MessageBox.Show("Changing databases will require clearing the transaction history and a sync to the new database", "Confirm", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        Name = CStr(cmbDatabases.SelectedItem).Trim
                        Globals.Options.LockdownDBName = Name.Trim
                        ' The trimmed name matches the keys trimmed at load.
                        Globals.Options.LockdownDB = _Servers(CStr(cmbDatabases.SelectedItem).Trim)
                        strSQL = "DELETE FROM Transactions WHERE TransactionID > 0"
                        Globals.Db.SqlNonQuery(strSQL)
                        Sync.Synchronize()
                        RaiseEvent DatabaseSaved(Me, New EventArgs)
                        Me.Close()
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try
            End If
        Else
            Try
                Name = CStr(cmbDatabases.SelectedItem).Trim
                Globals.Options.LockdownDBName = Name.Trim
                Globals.Options.LockdownDB = _Servers(CStr(cmbDatabases.SelectedItem).Trim)
                RaiseEvent DatabaseSaved(Me, New EventArgs)
                Me.Close()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs on every close, including Cancel and the load error path, releasing the connection
    ''' taken in the constructor.
    ''' </summary>
    Private Sub frmDatabaseOptions_Closing(ByVal sender As Object, _
    ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        SiteDB.CloseConnection()
    End Sub
End Class
