' Runs text SQL over one SqlConnection and can enlist every command in a single pending
' transaction. The connection string is set in the constructor, and OpenConnection must run before
' any command or BeginTransaction. GetReader, SQLScalar and SQLNonQuery each build a new command
' and read the shared transaction flag. Transactions do not nest: BeginTransaction does nothing
' while one is pending, and Commit or Rollback does nothing when none is pending.
Imports System.Data.SqlClient
Public Class RemoteDatabase

    Private _dbconn As New SqlClient.SqlConnection
    ''' <summary>
    ''' True only between a BeginTransaction and the next CommitTransaction or RollbackTransaction.
    ''' It tells each executor whether to attach _Txn.
    ''' </summary>
    Private _TransactionInProgress As Boolean = False
    Private _Txn As SqlTransaction

    Public Sub New(ByVal Connection As String)
        _dbconn.ConnectionString = Connection
    End Sub

    Public Sub OpenConnection()
        _dbconn.Open()
    End Sub

    Public Sub CloseConnection()
        _dbconn.Close()
    End Sub

    Public Function GetReader(ByVal sql As String) As SqlDataReader
        Dim c As New SqlClient.SqlCommand
        c.CommandType = CommandType.Text
        c.CommandText = sql
        c.Connection = _dbconn
        ' SqlClient rejects a command on a connection that has a pending local transaction unless
        ' the command's Transaction is set, so this step must stay in every executor.
        If _TransactionInProgress = True Then
            c.Transaction = _Txn
        End If
        ' By default a connection with an open reader cannot run another command, so the caller
        ' must close this reader before using the other methods.
        Return c.ExecuteReader
    End Function

    ''' <summary>
    ''' Executes a Scalar SQL statement
    ''' </summary>
    ''' <param name="sql">The SQL Statement</param>
    ''' <returns>Returns the value of the statement</returns>
    Public Function SQLScalar(ByVal sql As String) As Object
        Dim c As New SqlClient.SqlCommand
        c.CommandType = CommandType.Text
        c.Connection = _dbconn
        c.CommandText = sql
        If _TransactionInProgress = True Then
            c.Transaction = _Txn
        End If
        Return c.ExecuteScalar
    End Function

    Public Function SQLNonQuery(ByVal sql As String) As Integer
        Dim c As New SqlClient.SqlCommand
        c.CommandType = CommandType.Text
        c.CommandText = sql
        c.Connection = _dbconn
        If _TransactionInProgress = True Then
            c.Transaction = _Txn
        End If
        Return c.ExecuteNonQuery
    End Function

#Region "Transactions"

    Public Sub BeginTransaction()
        If _TransactionInProgress = False Then
            ' Throws if the connection is not open.
            _Txn = _dbconn.BeginTransaction
            _TransactionInProgress = True
        End If
    End Sub

    Public Sub CommitTransaction()
        If _TransactionInProgress = True Then
            ' The flag clears only after Commit returns. If Commit throws, the flag stays True.
            _Txn.Commit()
            _TransactionInProgress = False
        End If
    End Sub

    Public Sub RollbackTransaction()
        If _TransactionInProgress = True Then
            _Txn.Rollback()
            _TransactionInProgress = False
        End If
    End Sub
#End Region

End Class
