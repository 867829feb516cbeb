' Stand-in for SQL Server CE (System.Data.SqlServerCe; not the real product, which is not to be had
' here). Only the members the program calls. The work is handed on to SQLite: "Data Source=<path>"
' opens <path>, a file in the working folder; the password (pwd=) is not applied. Values come back
' typed by their column's declared type as SQL CE returns them; "?" binds by position, "@name" by
' name; datetime columns compare as dates and text without regard to case, as SQL CE's; failures
' raise SqlCeException, a corrupt file or one that is no database with native error 25017.
Imports System.Collections
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Public Class SqlCeError
        Private ReadOnly _message As String
        Private ReadOnly _nativeError As Integer

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
            _message = message
            _nativeError = nativeError
        End Sub

        ''' <summary>
        ''' Always E_FAIL in this stub, whatever the error; real SQL CE gives each error its own
        ''' HRESULT.
        ''' </summary>
        Public ReadOnly Property HResult As Integer
            Get
                Return SqlCeException.E_FAIL
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        Public ReadOnly Property NativeError As Integer
            Get
                Return _nativeError
            End Get
        End Property

        ''' <summary>
        ''' Always "SQLite" here, where real SQL CE names its own provider as the source of the
        ''' error.
        ''' </summary>
        Public ReadOnly Property Source As String
            Get
                Return "SQLite"
            End Get
        End Property

        ''' <summary>
        ''' Fixed zeros in this stub, as ErrorParameters below is fixed empty strings. In real SQL
        ''' CE these three numbers and three strings carry details of the particular error, so code
        ''' that reads them learns nothing here.
        ''' </summary>
        Public ReadOnly Property NumericErrorParameters As Integer()
            Get
                Return New Integer() {0, 0, 0}
            End Get
        End Property

        Public ReadOnly Property ErrorParameters As String()
            Get
                Return New String() {"", "", ""}
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "SqlCeError: " & _message
        End Function
    End Class

    Public Class SqlCeErrorCollection
        Implements IEnumerable

        Private ReadOnly _errors As New ArrayList

        Friend Sub Add(ByVal e As SqlCeError)
            _errors.Add(e)
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As SqlCeError
            Get
                Return CType(_errors(index), SqlCeError)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _errors.GetEnumerator()
        End Function
    End Class

    Public Class SqlCeException
        Inherits DbException

        Friend Const E_FAIL As Integer = &H80004005
        ''' <summary>SQL CE's native errors for what the program handles.</summary>
        Friend Const CORRUPT_DATABASE As Integer = 25017
        Friend Const FILE_NOT_FOUND As Integer = 25046
        Friend Const FILE_EXISTS As Integer = 25114
        Friend Const DUPLICATE_VALUE As Integer = 25016
        Friend Const PARSE_ERROR As Integer = 25501

        Private ReadOnly _errors As New SqlCeErrorCollection

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
            MyBase.New(message, E_FAIL)
            _errors.Add(New SqlCeError(message, nativeError))
        End Sub

        ''' <summary>The SQLite result code of a failed call, as SQL CE's native error.</summary>
        Friend Shared Function FromSqlite(ByVal db As IntPtr, ByVal code As Integer) As SqlCeException
            Dim message As String = If(db = IntPtr.Zero, "SQLite error " & code, Sqlite.Text(Sqlite.sqlite3_errmsg(db)))
            Select Case code And &HFF
                Case Sqlite.SQLITE_CORRUPT, Sqlite.SQLITE_NOTADB
                    Return New SqlCeException(message, CORRUPT_DATABASE)
                Case Sqlite.SQLITE_CONSTRAINT
                    Return New SqlCeException(message, DUPLICATE_VALUE)
                Case Else
                    Return New SqlCeException(message, PARSE_ERROR)
            End Select
        End Function

        Public ReadOnly Property Errors As SqlCeErrorCollection
            Get
                Return _errors
            End Get
        End Property

        Public ReadOnly Property NativeError As Integer
            Get
                Return _errors(0).NativeError
            End Get
        End Property
    End Class

    Public Class SqlCeConnection
        Inherits DbConnection

        Private _connectionString As String = ""
        Private _db As IntPtr = IntPtr.Zero

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        ''' <summary>The file named by "Data Source=" of a connection string.</summary>
        Friend Shared Function PathOf(ByVal connectionString As String) As String
            For Each part As String In connectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim.Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Return pair(1).Trim
            Next
            Throw New ArgumentException("The connection string names no Data Source.")
        End Function

        Friend ReadOnly Property Handle As IntPtr
            Get
                If _db = IntPtr.Zero Then Throw New InvalidOperationException("The connection is not open.")
                Return _db
            End Get
        End Property

        Public Overrides Sub Open()
            Dim path As String = PathOf(_connectionString)
            If Not File.Exists(path) Then Throw New SqlCeException("The database file cannot be found. [ File name = " & path & " ]", SqlCeException.FILE_NOT_FOUND)
            Dim db As IntPtr
            Dim rc As Integer = Sqlite.sqlite3_open_v2(Sqlite.Utf8(path), db, 2, IntPtr.Zero)
            If rc <> Sqlite.SQLITE_OK Then
                Dim ex As SqlCeException = SqlCeException.FromSqlite(db, rc)
                Sqlite.sqlite3_close_v2(db)
                Throw ex
            End If
            Sqlite.sqlite3_create_collation(db, Sqlite.Utf8("CEDATE"), 1, IntPtr.Zero, Sqlite.DateCollation)
            _db = db
            Try
                ' SQLite reads the file only at the first statement: a file that is no database fails here.
                Dim check As New SqlCeCommand("SELECT COUNT(*) FROM sqlite_master", Me)
                check.ExecuteScalar()
            Catch
                Close()
                Throw
            End Try
        End Sub

        Public Overrides Sub Close()
            If _db <> IntPtr.Zero Then
                Sqlite.sqlite3_close_v2(_db)
                _db = IntPtr.Zero
            End If
        End Sub

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(_db = IntPtr.Zero, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Shadows Function BeginTransaction() As SqlCeTransaction
            Return New SqlCeTransaction(Me)
        End Function

        ''' <summary>
        ''' The isolation level asked for is ignored, and the transaction always reports
        ''' Serializable. Real SQL CE applies the level given, and uses ReadCommitted when none is
        ''' given.
        ''' </summary>
        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand("", Me)
        End Function

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return PathOf(_connectionString)
            End Get
        End Property

        ''' <summary>
        ''' A fixed string in this stub, where real SQL CE reports the version of the engine
        ''' actually in use.
        ''' </summary>
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "3.5"
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As SqlCeConnection

        Friend Sub New(ByVal connection As SqlCeConnection)
            _connection = connection
            Execute("BEGIN")
        End Sub

        Private Sub Execute(ByVal sql As String)
            Dim cmd As New SqlCeCommand(sql, _connection)
            cmd.ExecuteNonQuery()
        End Sub

        Public Overrides Sub Commit()
            Execute("COMMIT")
        End Sub

        Public Overrides Sub Rollback()
            Execute("ROLLBACK")
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return IsolationLevel.Serializable
            End Get
        End Property
    End Class

    Public Class SqlCeParameter
        Inherits DbParameter

        Private _name As String = ""
        Private _sourceColumn As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            _name = name
            Me.Value = value
        End Sub

        ''' <summary>
        ''' SqlDbType, DbType and Size are only stored here. Bind chooses the storage from the
        ''' value's runtime type, where real SQL CE converts the value to the parameter's declared
        ''' type.
        ''' </summary>
        Public Property SqlDbType As SqlDbType
        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Property ParameterName As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = If(value, "")
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return _sourceColumn
            End Get
            Set(ByVal value As String)
                _sourceColumn = If(value, "")
            End Set
        End Property

        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of SqlCeParameter)

        Public Overloads Function Add(ByVal parameter As SqlCeParameter) As SqlCeParameter
            _items.Add(parameter)
            Return parameter
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal type As SqlDbType, ByVal size As Integer, ByVal sourceColumn As String) As SqlCeParameter
            Dim p As New SqlCeParameter With {.ParameterName = name, .SqlDbType = type, .Size = size, .SourceColumn = sourceColumn}
            Return Add(p)
        End Function

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            Add(CType(value, SqlCeParameter))
            Return _items.Count - 1
        End Function

        ''' <summary>The parameter of that name, with or without its "@".</summary>
        Friend Function Find(ByVal name As String) As SqlCeParameter
            Dim bare As String = name.TrimStart("@"c, ":"c, "$"c)
            For Each p As SqlCeParameter In _items
                If p.ParameterName.TrimStart("@"c).Equals(bare, StringComparison.OrdinalIgnoreCase) Then Return p
            Next
            Throw New SqlCeException("No value given for parameter " & name, SqlCeException.PARSE_ERROR)
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overloads Overrides Function Contains(ByVal value As Object) As Boolean
            Return _items.Contains(TryCast(value, SqlCeParameter))
        End Function

        Public Overloads Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Public Overloads Overrides Function IndexOf(ByVal value As Object) As Integer
            Return _items.IndexOf(TryCast(value, SqlCeParameter))
        End Function

        Public Overloads Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return _items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            _items.Insert(index, CType(value, SqlCeParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            _items.Remove(CType(value, SqlCeParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal parameterName As String)
            RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overloads Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return _items(IndexOf(parameterName))
        End Function

        Protected Overloads Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            _items(index) = CType(value, SqlCeParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            _items(IndexOf(parameterName)) = CType(value, SqlCeParameter)
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand

        Private ReadOnly _parameters As New SqlCeParameterCollection
        Private _connection As SqlCeConnection
        Private _transaction As SqlCeTransaction

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            _connection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

        Public Shadows Property Connection As SqlCeConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As SqlCeConnection)
                _connection = value
            End Set
        End Property

        Public Shadows Property Transaction As SqlCeTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As SqlCeTransaction)
                _transaction = value
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As DbConnection)
                _connection = CType(value, SqlCeConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As DbTransaction)
                _transaction = CType(value, SqlCeTransaction)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlCeParameter()
        End Function

        ''' <summary>
        ''' SQL CE's table definitions in SQLite's words: IDENTITY(s,i) becomes SQLite's own row key,
        ''' datetime columns compare as dates, and text without regard to case.
        ''' </summary>
        Private Shared Function Translate(ByVal sql As String) As String
            If Regex.IsMatch(sql, "^\s*(CREATE\s+TABLE|ALTER\s+TABLE)", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "", RegexOptions.IgnoreCase)
                sql = Regex.Replace(sql, "\bdatetime\b", "datetime COLLATE CEDATE", RegexOptions.IgnoreCase)
                sql = Regex.Replace(sql, "\b(nvarchar|nchar|ntext)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
            End If
            Return sql
        End Function

        ''' <summary>Prepares the statement and binds the parameters: "?" by position, names by name.</summary>
        Friend Overloads Function Prepare(ByRef db As IntPtr) As IntPtr
            db = _connection.Handle
            Dim stmt, tail As IntPtr
            Dim rc As Integer = Sqlite.sqlite3_prepare_v2(db, Sqlite.Utf8(Translate(CommandText)), -1, stmt, tail)
            If rc <> Sqlite.SQLITE_OK Then Throw SqlCeException.FromSqlite(db, rc)
            Dim position As Integer = 0
            For i As Integer = 1 To Sqlite.sqlite3_bind_parameter_count(stmt)
                Dim name As String = Sqlite.Text(Sqlite.sqlite3_bind_parameter_name(stmt, i))
                Dim p As SqlCeParameter
                If name Is Nothing Then
                    p = _parameters(position)
                    position += 1
                Else
                    p = _parameters.Find(name)
                End If
                Bind(stmt, i, p.Value)
            Next
            Return stmt
        End Function

        Private Shared Sub Bind(ByVal stmt As IntPtr, ByVal i As Integer, ByVal value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                Sqlite.sqlite3_bind_null(stmt, i)
            ElseIf TypeOf value Is Boolean Then
                Sqlite.sqlite3_bind_int64(stmt, i, If(CBool(value), 1, 0))
            ElseIf TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long Then
                Sqlite.sqlite3_bind_int64(stmt, i, CLng(value))
            ElseIf TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                Sqlite.sqlite3_bind_double(stmt, i, CDbl(value))
            ElseIf TypeOf value Is DateTime Then
                Dim text() As Byte = Sqlite.Utf8(CDate(value).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd("."c))
                Sqlite.sqlite3_bind_text(stmt, i, text, text.Length - 1, Sqlite.Transient)
            Else
                Dim text() As Byte = Sqlite.Utf8(CStr(value))
                Sqlite.sqlite3_bind_text(stmt, i, text, text.Length - 1, Sqlite.Transient)
            End If
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim db As IntPtr
            Dim stmt As IntPtr = Prepare(db)
            Try
                Dim before As Integer = Sqlite.sqlite3_total_changes(db)
                Dim rc As Integer
                Do
                    rc = Sqlite.sqlite3_step(stmt)
                Loop While rc = Sqlite.SQLITE_ROW
                If rc <> Sqlite.SQLITE_DONE Then Throw SqlCeException.FromSqlite(db, rc)
                Dim changes As Integer = Sqlite.sqlite3_total_changes(db) - before
                Return If(Regex.IsMatch(CommandText, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase), changes, -1)
            Finally
                Sqlite.sqlite3_finalize(stmt)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using reader As SqlCeDataReader = ExecuteReader()
                If reader.Read() Then Return reader.GetValue(0)
                Return Nothing
            End Using
        End Function

        Public Shadows Function ExecuteReader() As SqlCeDataReader
            Dim db As IntPtr
            Return New SqlCeDataReader(db, Prepare(db))
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader()
        End Function

        Public Overrides Sub Cancel()
        End Sub

        Public Overloads Overrides Sub Prepare()
        End Sub
    End Class

    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private _db As IntPtr
        Private _stmt As IntPtr
        Private _names() As String
        Private _declared() As String
        Private _pendingRow As Boolean
        Private _hasRows As Boolean
        Private _started As Boolean

        ''' <summary>The first step is taken here, so that types and HasRows are known before Read.</summary>
        Friend Sub New(ByVal db As IntPtr, ByVal stmt As IntPtr)
            _db = db
            _stmt = stmt
            Dim n As Integer = Sqlite.sqlite3_column_count(stmt)
            ReDim _names(n - 1)
            ReDim _declared(n - 1)
            For i As Integer = 0 To n - 1
                _names(i) = Sqlite.Text(Sqlite.sqlite3_column_name(stmt, i))
                Dim decl As String = Sqlite.Text(Sqlite.sqlite3_column_decltype(stmt, i))
                _declared(i) = If(decl Is Nothing, "", decl.Split("("c)(0).Trim.ToLowerInvariant)
            Next
            Dim rc As Integer = Sqlite.sqlite3_step(stmt)
            If rc <> Sqlite.SQLITE_ROW AndAlso rc <> Sqlite.SQLITE_DONE Then
                Dim ex As SqlCeException = SqlCeException.FromSqlite(db, rc)
                Close()
                Throw ex
            End If
            _hasRows = rc = Sqlite.SQLITE_ROW
            _pendingRow = _hasRows
        End Sub

        Public Overrides Function Read() As Boolean
            If _stmt = IntPtr.Zero Then Return False
            If Not _started Then
                _started = True
                Return _pendingRow
            End If
            Dim rc As Integer = Sqlite.sqlite3_step(_stmt)
            If rc = Sqlite.SQLITE_ROW Then Return True
            If rc <> Sqlite.SQLITE_DONE Then Throw SqlCeException.FromSqlite(_db, rc)
            Return False
        End Function

        Public Overrides Sub Close()
            If _stmt <> IntPtr.Zero Then
                Sqlite.sqlite3_finalize(_stmt)
                _stmt = IntPtr.Zero
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _stmt = IntPtr.Zero
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _names.Length
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _hasRows
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return -1
            End Get
        End Property

        Public Overrides Function NextResult() As Boolean
            Return False
        End Function

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return _names(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            For i As Integer = 0 To _names.Length - 1
                If String.Equals(_names(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return _declared(ordinal)
        End Function

        ''' <summary>SQL CE's type for a declared column type; an expression's follows its value.</summary>
        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            ' Numeric and money columns have no case here, so they fall to the stored value and
            ' come back as Double, or as Integer or Long when whole. Real SQL CE returns Decimal
            ' for them.
            Select Case _declared(ordinal)
                Case "int", "integer", "smallint", "tinyint" : Return GetType(Integer)
                Case "bigint" : Return GetType(Long)
                Case "bit" : Return GetType(Boolean)
                Case "datetime" : Return GetType(DateTime)
                Case "float", "real" : Return GetType(Double)
                Case "nvarchar", "nchar", "ntext", "varchar", "char", "text" : Return GetType(String)
            End Select
            Select Case Sqlite.sqlite3_column_type(_stmt, ordinal)
                Case Sqlite.SQLITE_INTEGER : Return If(IsInteger(Sqlite.sqlite3_column_int64(_stmt, ordinal)), GetType(Integer), GetType(Long))
                Case Sqlite.SQLITE_FLOAT : Return GetType(Double)
                Case Else : Return GetType(String)
            End Select
        End Function

        Private Shared Function IsInteger(ByVal value As Long) As Boolean
            Return value >= Integer.MinValue AndAlso value <= Integer.MaxValue
        End Function

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Dim storage As Integer = Sqlite.sqlite3_column_type(_stmt, ordinal)
            If storage = Sqlite.SQLITE_NULL Then Return DBNull.Value
            Dim type As Type = GetFieldType(ordinal)
            Dim text As String = Sqlite.Text(Sqlite.sqlite3_column_text(_stmt, ordinal), Sqlite.sqlite3_column_bytes(_stmt, ordinal))
            If type Is GetType(String) Then Return text
            If type Is GetType(DateTime) Then Return DateTime.Parse(text)
            If type Is GetType(Double) Then Return Sqlite.sqlite3_column_double(_stmt, ordinal)
            Dim number As Long = Sqlite.sqlite3_column_int64(_stmt, ordinal)
            If type Is GetType(Boolean) Then Return number <> 0
            If type Is GetType(Long) Then Return number
            Return CInt(number)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Default Public Overloads Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overloads Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return Sqlite.sqlite3_column_type(_stmt, ordinal) = Sqlite.SQLITE_NULL
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return CBool(GetValue(ordinal))
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return CByte(GetValue(ordinal))
        End Function

        ''' <summary>
        ''' Always throws in this stub, as GetChars below does too. Real SQL CE copies the column's
        ''' bytes or characters into the buffer from the given offset.
        ''' </summary>
        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return CChar(GetValue(ordinal))
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As DateTime
            Return CDate(GetValue(ordinal))
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return CDec(GetValue(ordinal))
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return CDbl(GetValue(ordinal))
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return CSng(GetValue(ordinal))
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return New Guid(CStr(GetValue(ordinal)))
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return CShort(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return CInt(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return CLng(GetValue(ordinal))
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Return CStr(GetValue(ordinal))
        End Function

        ''' <summary>
        ''' Nothing in this stub, where real SQL CE returns a table describing each column of the
        ''' result.
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Return Nothing
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter

        Public Shadows Property SelectCommand As SqlCeCommand
            Get
                Return CType(MyBase.SelectCommand, SqlCeCommand)
            End Get
            Set(ByVal value As SqlCeCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property InsertCommand As SqlCeCommand
            Get
                Return CType(MyBase.InsertCommand, SqlCeCommand)
            End Get
            Set(ByVal value As SqlCeCommand)
                MyBase.InsertCommand = value
            End Set
        End Property

        Public Shadows Property UpdateCommand As SqlCeCommand
            Get
                Return CType(MyBase.UpdateCommand, SqlCeCommand)
            End Get
            Set(ByVal value As SqlCeCommand)
                MyBase.UpdateCommand = value
            End Set
        End Property

        Public Shadows Property DeleteCommand As SqlCeCommand
            Get
                Return CType(MyBase.DeleteCommand, SqlCeCommand)
            End Get
            Set(ByVal value As SqlCeCommand)
                MyBase.DeleteCommand = value
            End Set
        End Property
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        Public Property LocalConnectionString As String

        ''' <summary>Makes a new, empty database file.</summary>
        Public Sub CreateDatabase()
            Dim path As String = SqlCeConnection.PathOf(LocalConnectionString)
            If File.Exists(path) Then Throw New SqlCeException("The database file already exists. [ File name = " & path & " ]", SqlCeException.FILE_EXISTS)
            File.WriteAllBytes(path, New Byte() {})
            Using c As New SqlCeConnection(LocalConnectionString)
                c.Open()
                Dim cmd As New SqlCeCommand("VACUUM", c)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Writes a compacted copy of the database to the destination's file.</summary>
        Public Sub Compact(ByVal destinationConnectionString As String)
            ' A null or empty destination string fails here, because PathOf finds no Data Source.
            ' Real SQL CE compacts the source database in place in that case.
            Dim destination As String = SqlCeConnection.PathOf(destinationConnectionString)
            Using c As New SqlCeConnection(LocalConnectionString)
                c.Open()
                Dim cmd As New SqlCeCommand("VACUUM INTO @destination", c)
                cmd.Parameters.Add(New SqlCeParameter("@destination", destination))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
