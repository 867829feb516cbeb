Option Explicit On 
Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' Shares one connection and one transaction among nested callers through two counters. It caches
''' one adapter per select text. It builds searches from criteria that every DBSelectQuery call
''' clears.
''' </summary>
Public Class DatabaseTest
    Public DataAdapters As New DataAdapters

#Region "Private Storage"
    Private _Connection As IDbConnection
    Private _sConnectString As String
    Private _Provider As DataProviderType
    Private _DataAdapterCache As New Hashtable
    Private _DBTransaction As IDbTransaction
    Private _bTransactionInProgress As Boolean
    ''' <summary>
    ''' Counts nested JoinTransaction calls. The database commit happens only when CommitTransaction
    ''' brings this back to 0.
    ''' </summary>
    Private _iJoinTransactions As Integer
    ''' <summary>
    ''' Counts JoinConnection calls not yet matched by CloseConnection. The connection closes when
    ''' this drops to 0 or below.
    ''' </summary>
    Private _iJoinConnections As Integer
    Private _SearchCriteria As New ArrayList
    Private _SearchCriteriaGroups As New ArrayList
#End Region

    ' ReadOnly Property to check for Transaction in progress 
    Public ReadOnly Property TransactionInProgress() As Boolean
        Get
            Return _bTransactionInProgress
        End Get
    End Property

#Region "Transaction Control"
    'Attempt to join a transaction.  If an transaction hasn't been started yet
    'will start a new transaction.
    'Use transactions around the data layer calls if defining business rules
    Public Sub JoinTransaction()
        ' Example: Join then Join gives a count of 2. The first Commit lowers it to 1 and commits
        ' nothing. The second Commit lowers it to 0 and commits.
        If _bTransactionInProgress Then
            'Currently running a transaction, joint instead of starting a new one
            _iJoinTransactions += 1
        Else
            'This is the first attempt at starting a transaction, so start one
            BeginTransaction()
            ' The flag must be set after BeginTransaction, because BeginTransaction returns
            ' without starting anything when the flag is already true.
            _bTransactionInProgress = True
        End If
    End Sub

    'Begin DB transaction.  Do not use BeginTransaction anywhere other than this class.
    'Use JoinTransaction to start a transaction.
    'Use commit or rollback to clean up transactions.
    Private Sub BeginTransaction()
        Dim cn As IDbConnection
        If _bTransactionInProgress Then
            Debug.WriteLine("BeginTransaction called with a transaction already in progress")
            Exit Sub
        End If

        'get a connection and then open a transaction
        cn = Me.JoinConnection()
        _DBTransaction = cn.BeginTransaction
        DataAdapters.EnrollTransaction(_DBTransaction)

        ' The starting call counts as the first join.
        _iJoinTransactions = 1
        Exit Sub

    End Sub

    'CommitTransaction attempts to commit the current transaction.  If doing a
    'joint transaction, will only actually commit the transaction if this is the
    'last call to commit.
    Public Sub CommitTransaction()
        'if no transaction in progress, get out
        If Not _bTransactionInProgress Then
            Debug.WriteLine("CommitTransaction called with NO transaction in progress.")
            Exit Sub
        End If

        _iJoinTransactions -= 1
        If _iJoinTransactions >= 1 Then
            'We have a joint transaction, just keeps track of calls to
            'begin and end, this was not actual end (or commit).
            Exit Sub
        End If

        'commit
        _DBTransaction.Commit()

        _bTransactionInProgress = False
        Me.CloseConnection()

    End Sub
    'aborts the current transaction
    Public Sub RollbackTransaction()

        'no transaction in progress, out of here
        If Not _bTransactionInProgress Then
            Debug.WriteLine("RollbackTransaction called with NO transaction in progress.")
            Exit Sub
        End If

        ' Rollback ignores the join depth. One rollback from any nested caller ends the whole
        ' transaction, and later CommitTransaction calls find no transaction and return.
        _DBTransaction.Rollback()
        _bTransactionInProgress = False

        Me.CloseConnection()

        _iJoinTransactions = 0

        Exit Sub
    End Sub
#End Region

#Region "Connection Control"

    'attempt to join a database connection.  If one has not been made then one will
    'be opened for this call
    Public Function JoinConnection() As IDbConnection
        ' Every call must be matched by one CloseConnection. Commands from GetCommand join as
        ' well, so a reader from GetReader keeps the connection open until its caller closes it.
        _iJoinConnections += 1
        Return Connection
    End Function

    'close the connection
    Public Function CloseConnection() As Long
        _iJoinConnections -= 1

        ' Only the last joiner closes the connection. The object is kept, and Connection reopens
        ' it on the next join.
        If _iJoinConnections <= 0 Then
            _Connection.Close()
        End If
    End Function

    Public Function TestConnection() As Boolean
        Me.JoinConnection()
        Me.CloseConnection()
        Return True
    End Function

    'Private sub to handle retrieving and opening the connection to the DB
    Private ReadOnly Property Connection() As IDbConnection
        Get
            ' The connection object is created once and reopened on later joins.
            If _Connection Is Nothing Then
                OpenConnection()
            ElseIf _Connection.State = ConnectionState.Closed Then
                _Connection.Open()
            End If
            Return _Connection
        End Get
    End Property

    Private Function OpenConnection() As IDbConnection

        Select Case _Provider
            Case DataProviderType.SQLSERVER
                _Connection = New SqlConnection(_sConnectString)
            Case Else
                Throw New Exception("Invalid Provider Type")
        End Select
        _Connection.Open()
        OpenConnection = _Connection
        ' This runs only when the connection object is first created. Later reopens reuse the same
        ' object, so adapters given it here stay bound to it.
        DataAdapters.UpdateConnections(_Connection)
    End Function
#End Region

#Region "DataAdapter Functions"
    Public Function GetAdapter(ByVal SelectCommand As String) As IDbDataAdapter
        'Gets and saves an adapter with the specific selectcommand for later use in filling or
        'updating datasets
        'NOTE: each distinct selectcommand should have its own adapter, this is for speed and 
        'to get the updateable dataset to work for multitable select commands

        Dim sCommand As String
        Dim Adapter As IDbDataAdapter

        'construct a key that will identify this specific command
        sCommand = Trim(SelectCommand)

        'if Cache contains such a one, return that
        If _DataAdapterCache.Contains(sCommand) Then
            Return CType(_DataAdapterCache.Item(sCommand), IDbDataAdapter)
        End If

        'hasn't been built yet, build it and cache it
        Select Case _Provider
            Case DataProviderType.SQLSERVER
                Adapter = New SqlDataAdapter(SelectCommand, CType(Connection, SqlConnection))
            Case Else
                Throw New Exception("Invalid Provider Type")
        End Select

        _DataAdapterCache.Add(sCommand, Adapter)
        Return Adapter
    End Function

#End Region

#Region "Dataset Functions"
    Public Function GetDataSet() As DataSet
        'gets an empty dataset
        Return New DataSet
    End Function

    Public Function GetDataSet(ByVal SelectCommand As String) As DataSet
        Dim ds As DataSet = GetDataSet()
        FillDataSet(ds, SelectCommand)
        Return ds
    End Function

    Public Sub FillDataSet(ByRef dsData As DataSet, ByVal SelectCommand As String)
        'loads a dataset with the specified select statement
        'select statement needs to include schema information if that is desired
        Dim Adapter As IDbDataAdapter

        Adapter = GetAdapter(SelectCommand)
        Adapter.Fill(dsData)
    End Sub

    Public Sub UpdateDataSet(ByRef dsData As DataSet, ByVal SelectCommand As String)
        'Commit changes in a dataset to the database specified in the original SELECT 
        'statement passed into fillDataSet

        Dim Cmd As SqlCommandBuilder
        Dim Adapter As IDbDataAdapter

        Adapter = GetAdapter(SelectCommand)

        'build insert/update/delete statements
        If Adapter.UpdateCommand Is Nothing Then
            Select Case _Provider
                Case DataProviderType.SQLSERVER
                    Cmd = New SqlCommandBuilder(CType(Adapter, SqlDataAdapter))
                    Adapter.InsertCommand = Cmd.GetInsertCommand
                    Adapter.UpdateCommand = Cmd.GetUpdateCommand
                    Adapter.DeleteCommand = Cmd.GetDeleteCommand
                Case Else
                    Throw New Exception("Invalid Provider Type")
            End Select
        End If
        Adapter.Update(dsData)
    End Sub

#End Region

#Region "Datareader Functions"
    'for quick read only access to the database this function provides a datareader
    'object.

    Public Sub New(ByVal Provider As DataProviderType, ByVal ConnectString As String)
        Me._Provider = Provider
        Me._sConnectString = ConnectString
    End Sub

    Public Function GetCommand() As IDbCommand

        Select Case _Provider
            Case DataProviderType.SQLSERVER
                GetCommand = New SqlCommand
            Case Else
                Throw New Exception("Invalid Provider Type")
        End Select
        ' Joining counts toward the shared connection, so the caller must call CloseConnection
        ' once the command is done.
        GetCommand.Connection = JoinConnection

        ' SqlClient rejects a command on a connection with an open transaction unless the command
        ' carries that transaction.
        If TransactionInProgress = True Then GetCommand.Transaction = _DBTransaction

        Return GetCommand
    End Function

    ''' <summary>
    ''' Does not touch the join counters. The caller must open cn and set any transaction.
    ''' </summary>
    Public Shared Function GetCommand(ByVal iType As DataProviderType, ByVal cn As IDbConnection) As IDbCommand
        'generate a database command (for DDL statements)

        Select Case iType
            Case DataProviderType.SQLSERVER
                GetCommand = New SqlCommand
            Case Else
                Throw New Exception("Invalid Provider Type")
        End Select
        GetCommand.Connection = cn
        Return GetCommand
    End Function

    Public Function GetReader(ByVal SelectCommand As String) As IDataReader
        'get a datareader for a particular SQL statment

        Dim cmd As IDbCommand

        cmd = GetCommand()
        cmd.CommandType = CommandType.Text
        cmd.CommandText = SelectCommand
        ' The connection joined by GetCommand stays open for the reader. The caller must close the
        ' reader and then call CloseConnection.
        GetReader = cmd.ExecuteReader

    End Function

    Public Shared Function GetReader(ByVal iType As DataProviderType, ByVal cn As IDbConnection, _
            ByVal SelectCommand As String) As IDataReader
        'get a datareader for a particular SQL statment

        Dim cmd As IDbCommand

        cmd = GetCommand(iType, cn)
        cmd.CommandType = CommandType.Text
        cmd.CommandText = SelectCommand
        GetReader = cmd.ExecuteReader

    End Function

    Public Shared Function GetReader(ByVal iType As DataProviderType, ByVal cn As IDbConnection, _
            ByVal SelectCommand As String, ByVal Parameters As ICollection) As IDataReader
        'get a datareader for a particular SQL statment

        Dim cmd As IDbCommand
        Dim p As IDbDataParameter

        cmd = GetCommand(iType, cn)
        cmd.CommandType = CommandType.Text
        cmd.CommandText = SelectCommand

        ' A parameter object can belong to only one command's collection at a time, so each call
        ' needs fresh parameters.
        For Each p In Parameters
            cmd.Parameters.Add(p)
        Next p

        GetReader = cmd.ExecuteReader

    End Function

    Public Function SQLNonQuery(ByVal SQLStatement As String) As Integer
        Dim Cmd As IDbCommand
        Cmd = Me.GetCommand
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = SQLStatement

        Try
            SQLNonQuery = Cmd.ExecuteNonQuery()
        Finally
            CloseConnection()
        End Try
    End Function

    'Execute a basic SQL statement with the 10,000 timeout 
    Public Function SQLNonQueryNoTimeout(ByVal SQLStatement As String) As Integer

        Dim Cmd As IDbCommand

        Cmd = Me.GetCommand
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = SQLStatement
        ' CommandTimeout is in seconds. 10000 s is about 2 hours 47 minutes.
        Cmd.CommandTimeout = 10000
        Try
            SQLNonQueryNoTimeout = Cmd.ExecuteNonQuery()
        Finally
            CloseConnection()
        End Try

    End Function

    Public Function SQLScalar(ByVal SQLStatement As String) As Object

        Dim Cmd As IDbCommand

        Cmd = Me.GetCommand
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = SQLStatement
        Try
            SQLScalar = Cmd.ExecuteScalar()
        Finally
            CloseConnection()
        End Try

    End Function
#Region "Search Functions"

    ''' <summary>
    ''' Single-criterion search. The criterion is added and then consumed, because DBSelectQuery
    ''' clears all criteria.
    ''' </summary>
    Public Sub DBSelectQuery(ByVal ClearRecords As Boolean, ByRef ds As DataSet, ByRef da As SqlDataAdapter, _
            ByVal ParamName As String, ByVal ParamValue As Object, ByVal WhereTest As SearchParameter.ParamTestEnum)

        AddSelectParameter(ParamName, ParamValue, WhereTest, SearchParameter.OrderCriteriaEnum.None, False)
        DBSelectQuery(ClearRecords, ds, da)

    End Sub

    Private Function SearchGroupString(ByRef cmdFind As SqlCommand, ByRef Group As SearchParameterGroup, ByRef bWhereAdded As Boolean, ByRef bOrderAdded As Boolean, ByRef sFromSQL As System.Text.StringBuilder, ByVal sOrderSQL As System.Text.StringBuilder) As String
        Dim Param As SearchParameter
        Dim sWhereSQL As New System.Text.StringBuilder
        Dim sIntermediate As New System.Text.StringBuilder
        Dim sGroupAdd As String
        ' bWhereAdded means a term is already written, so the next term needs the group's operator
        ' first.
        For Each Param In _SearchCriteria
            If Param.GroupID = Group.ID Then
                If Param.IsJoin Then
                    sFromSQL.Append(", " & Param.ParamName)
                End If
                If Param.IsWhereClause Then
                    If Not bWhereAdded Then
                        bWhereAdded = True
                    Else
                        If Group.Logical = SearchParameterGroup.LogicalOperationEnum.AndOperation Then
                            sWhereSQL.Append(" AND ")
                        Else
                            sWhereSQL.Append(" OR ")
                        End If
                    End If
                    sWhereSQL.Append(Param.WhereString())
                End If
                If Param.IsOrderBy Then
                    If Not bOrderAdded Then
                        sOrderSQL.Append(" ORDER BY ")
                        bOrderAdded = True
                    Else
                        sOrderSQL.Append(", ")
                    End If
                    sOrderSQL.Append(Param.OrderString())
                End If
                If Param.IsParameter Then
                    'add parameter, with its index counter appended to the paramname.  This is to eliminate
                    'Errors when the same field is tested for 2+ criteria anded together
                    cmdFind.Parameters.Add(New SqlParameter("@" & Param.ParamName & Param.Index.ToString(), Param.ParamValue))
                End If
            End If
        Next Param

        Dim ChildGroup As SearchParameterGroup
        Dim bIntermediateWhere As Boolean
        For Each o As Object In _SearchCriteriaGroups
            'Find Child groups, and call this function recursively to append the child sql to the child group's sql
            If CType(o, SearchParameterGroup).ParentID = Group.ID And CType(o, SearchParameterGroup).ID <> Group.ID Then
                ChildGroup = CType(o, SearchParameterGroup)
                ' Reset for each child so that each child's first term has no leading operator.
                bIntermediateWhere = False
                ' bOrderAdded is shared through the recursion, so " ORDER BY " is written once
                ' across all groups.
                sGroupAdd = SearchGroupString(cmdFind, ChildGroup, bIntermediateWhere, bOrderAdded, sFromSQL, sOrderSQL)
                If sGroupAdd.Length > 0 Then
                    If sIntermediate.Length > 0 Then
                        If Group.Logical = SearchParameterGroup.LogicalOperationEnum.AndOperation Then
                            sIntermediate.Append(" AND ")
                        Else
                            sIntermediate.Append(" OR ")
                        End If
                    End If
                    sIntermediate.Append("(" & sGroupAdd & ")")
                End If
            End If
        Next

        ' The parenthesised child groups follow this group's own terms, joined with the same
        ' operator.
        If sIntermediate.Length > 0 Then
            If Not bWhereAdded Then
                bWhereAdded = True
            Else
                If Group.Logical = SearchParameterGroup.LogicalOperationEnum.AndOperation Then
                    sWhereSQL.Append(" AND ")
                Else
                    sWhereSQL.Append(" OR ")
                End If
            End If
            sWhereSQL.Append(sIntermediate.ToString)
        End If

        Return sWhereSQL.ToString
    End Function

    Public Sub DBSelectQuery(ByVal ClearRecords As Boolean, ByRef ds As DataSet, ByRef da As SqlDataAdapter)
        'Generic Search function.  Pass in datset, dataadapter and search parameters.  Records
        'Will be removed from the dataset and new records, returned by the search will be added.
        Dim cmdFind As New SqlCommand
        Dim Group As SearchParameterGroup
        Dim bWhereAdded As Boolean
        Dim bOrderAdded As Boolean
        Dim sFromSQL As New System.Text.StringBuilder
        Dim sWhereSQL As New System.Text.StringBuilder
        Dim sOrderSQL As New System.Text.StringBuilder
        Dim cmdOldSelect As SqlCommand

        Try
            If ClearRecords Then ds.Clear()

            'Is there a Root group to start the search.  If not, just default to an anded set
            'containing all the parameters that are not within a grouping
            Dim bUseRoot As Boolean
            ' A group with ID 0 becomes the root.
            For Each Group In _SearchCriteriaGroups
                If Group.ID = 0 Then
                    bUseRoot = True
                    Exit For
                End If
            Next
            ' Without a defined root, only criteria with GroupID 0 and groups with ParentID 0 are
            ' reached. Criteria in groups not reachable from the root add nothing.
            If Not bUseRoot Then
                Group = New SearchParameterGroup
                Group.Logical = SearchParameterGroup.LogicalOperationEnum.AndOperation
                Group.ID = 0
                Group.ParentID = 0
            End If

            'Build the beginning of the sql statement.  This constants string is for when
            'we are a multi table joine and need to qualify the name fields with a table name
            sWhereSQL.Append(SearchGroupString(cmdFind, Group, bWhereAdded, bOrderAdded, sFromSQL, sOrderSQL))
            ' Count 1 inserts " WHERE " once.
            If sWhereSQL.Length > 0 Then sWhereSQL.Insert(0, " WHERE ", 1)

            ' The adapter's select text must end with its FROM list. Joins are appended as ",
            ' Name", followed by WHERE and ORDER BY, so the text must not already contain those
            ' clauses.
            cmdFind.CommandText = da.SelectCommand.CommandText.ToString & sFromSQL.ToString & sWhereSQL.ToString & sOrderSQL.ToString
            cmdFind.CommandType = da.SelectCommand.CommandType
            cmdFind.Connection = da.SelectCommand.Connection
            cmdFind.Transaction = da.SelectCommand.Transaction

            'Use the new sql statement, but save the old one
            'so we can restore it on the DA when we are done
            cmdOldSelect = da.SelectCommand
            da.SelectCommand = cmdFind

            'Fill the dataset using the dynamically created adapter
            da.Fill(ds)
        Finally
            ' cmdOldSelect is set only after the swap, so the restore runs only when a swap
            ' happened, even if Fill throws.
            If cmdOldSelect IsNot Nothing Then da.SelectCommand = cmdOldSelect
            ' Criteria are cleared on success and on failure, so every search must add its
            ' criteria again.
            ResetSelectCriteria()
        End Try
    End Sub

    Public Sub ResetSelectCriteria()
        _SearchCriteria.Clear()
        _SearchCriteriaGroups.Clear()
    End Sub

    Private Function SelectParamNameTaken(ByRef Param As SearchParameter) As Boolean
        Dim p As SearchParameter

        ' Names are compared trimmed and case-insensitively, so "Age" and " age" compete for the
        ' same index numbers.
        For Each o As Object In _SearchCriteria
            p = CType(o, SearchParameter)
            If p.ParamName.Trim.ToUpper = Param.ParamName.Trim.ToUpper And p.Index = Param.Index Then Return True
        Next

        Return False
    End Function

    Public Sub AddSelectParameter(ByVal Name As String, ByVal Value As Object, ByVal Test As SearchParameter.ParamTestEnum, ByVal Order As SearchParameter.OrderCriteriaEnum, ByVal IsJoin As Boolean, Optional ByVal GroupID As Long = 0)
        Dim Param As SearchParameter

        Param = New SearchParameter
        Param.ParamName = Name
        Param.ParamValue = Value
        Param.WhereTest = Test
        Param.OrderCriteria = Order
        Param.Index = 0
        Param.GroupID = GroupID

        'find a free index number for this paramater name
        Do While SelectParamNameTaken(Param)
            Param.Index += 1
        Loop
        
        If IsJoin = True Then Param.JoinCriteria = SearchParameter.JoinCriteriaEnum.AddTable
        _SearchCriteria.Add(Param)
    End Sub

    ''' <summary>
    ''' ID 0 is the root. ParentID names the group that wraps this one in parentheses.
    ''' </summary>
    Public Sub AddSelectGroup(ByVal ID As Long, ByVal ParentID As Long, ByVal Logical As SearchParameterGroup.LogicalOperationEnum)
        Dim Group As SearchParameterGroup

        Group = New SearchParameterGroup
        Group.ID = ID
        Group.ParentID = ParentID
        Group.Logical = Logical

        _SearchCriteriaGroups.Add(Group)
    End Sub
#End Region

    'quote a database name so it can be placed in a statement
    Private Shared Function QuoteIdentifier(ByVal Name As String) As String
        ' Closing brackets are doubled. Example: a]b becomes [a]]b].
        Return "[" & Replace(Name, "]", "]]") & "]"
    End Function

    'double the quotes in a value placed inside a string literal
    Private Shared Function QuoteLiteral(ByVal Value As String) As String
        ' Surrounding quotes are not added; callers supply them. Example: O'Brien becomes
        ' O''Brien.
        Return Replace(Value, "'", "''")
    End Function

    Public Function Drop(ByVal DBName As String, ByVal BackupPath As String, ByVal BackupPassword As String) As Long
        ' The backup runs first. If it throws, the drop is never executed.
        Backup(DBName, BackupPath, BackupPassword)
        SQLNonQueryNoTimeout("DROP DATABASE " & QuoteIdentifier(DBName))
    End Function

    Public Function Backup(ByVal DBName As String, ByVal Path As String, ByVal Password As String) As Long
        ' Path must be non-empty. Example: "C:" becomes "C:\", so Combine gives C:\db.bak instead
        ' of the drive-relative C:db.bak.
        If Path(Path.Length - 1) = ":" Then Path = Path & "\"
        Dim sFullPath As String

        sFullPath = System.IO.Path.Combine(Path, DBName & ".bak")

        ' WITH FORMAT writes a new media header and overwrites existing backup sets in the file.
        ' SQL Server refuses BACKUP and DROP DATABASE inside a user transaction, so no transaction
        ' may be in progress.
        SQLNonQueryNoTimeout("BACKUP DATABASE " & QuoteIdentifier(DBName) & " To Disk='" & QuoteLiteral(sFullPath) & "' WITH FORMAT, PASSWORD = '" & QuoteLiteral(Password) & "'")
    End Function

    Public Function ScheduleBackup(ByVal Path As String, ByVal Time As DateTime) As Long

    End Function

    Public Function Attach(ByVal DBName As String, ByVal MDFFile As String, ByVal LDFFile As String) As Boolean
        Dim sCommand As String

        ' Each value sits inside an N'...' literal, so only its quotes are doubled.
        sCommand = "EXEC sp_attach_db @dbname = N'" & QuoteLiteral(DBName) & "',@filename1 = N'" & QuoteLiteral(MDFFile) & "',@filename2 = N'" & QuoteLiteral(LDFFile) & "'"
        SQLNonQuery(sCommand)
    End Function

    Public Function Detach(ByVal DBName As String) As Boolean
        Dim sCommand As String

        sCommand = "EXEC sp_detach_db @dbname = N'" & QuoteLiteral(DBName) & "',@skipchecks = False"
        SQLNonQuery(sCommand)
    End Function

#End Region

End Class
