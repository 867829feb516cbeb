' Stand-in for SQL Server CE (not the real product): the calls into SQLite, the library that
' does the work. "sqlite3" is Debian's libsqlite3 (mapped in Mono's config).
Imports System.Runtime.InteropServices
Imports System.Text

Namespace System.Data.SqlServerCe

    Friend Class Sqlite
        Public Const SQLITE_OK As Integer = 0
        Public Const SQLITE_ROW As Integer = 100
        Public Const SQLITE_DONE As Integer = 101
        Public Const SQLITE_INTEGER As Integer = 1
        Public Const SQLITE_FLOAT As Integer = 2
        Public Const SQLITE_TEXT As Integer = 3
        Public Const SQLITE_NULL As Integer = 5
        Public Const SQLITE_CORRUPT As Integer = 11
        Public Const SQLITE_CONSTRAINT As Integer = 19
        Public Const SQLITE_NOTADB As Integer = 26
        Private Const SQLITE_UTF8 As Integer = 1

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function CompareCallback(ByVal arg As IntPtr, ByVal len1 As Integer, ByVal p1 As IntPtr, ByVal len2 As Integer, ByVal p2 As IntPtr) As Integer

        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_open_v2(ByVal filename As Byte(), ByRef db As IntPtr, ByVal flags As Integer, ByVal vfs As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_close_v2(ByVal db As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_errmsg(ByVal db As IntPtr) As IntPtr
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_prepare_v2(ByVal db As IntPtr, ByVal sql As Byte(), ByVal nBytes As Integer, ByRef stmt As IntPtr, ByRef tail As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_step(ByVal stmt As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_finalize(ByVal stmt As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_total_changes(ByVal db As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_parameter_count(ByVal stmt As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_parameter_name(ByVal stmt As IntPtr, ByVal index As Integer) As IntPtr
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_null(ByVal stmt As IntPtr, ByVal index As Integer) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_int64(ByVal stmt As IntPtr, ByVal index As Integer, ByVal value As Long) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_double(ByVal stmt As IntPtr, ByVal index As Integer, ByVal value As Double) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_bind_text(ByVal stmt As IntPtr, ByVal index As Integer, ByVal value As Byte(), ByVal n As Integer, ByVal destructor As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_count(ByVal stmt As IntPtr) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_name(ByVal stmt As IntPtr, ByVal i As Integer) As IntPtr
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_decltype(ByVal stmt As IntPtr, ByVal i As Integer) As IntPtr
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_type(ByVal stmt As IntPtr, ByVal i As Integer) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_int64(ByVal stmt As IntPtr, ByVal i As Integer) As Long
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_double(ByVal stmt As IntPtr, ByVal i As Integer) As Double
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_text(ByVal stmt As IntPtr, ByVal i As Integer) As IntPtr
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_column_bytes(ByVal stmt As IntPtr, ByVal i As Integer) As Integer
        End Function
        <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function sqlite3_create_collation(ByVal db As IntPtr, ByVal name As Byte(), ByVal textRep As Integer, ByVal arg As IntPtr, ByVal compare As CompareCallback) As Integer
        End Function

        ''' <summary>SQLITE_TRANSIENT: SQLite copies a bound value at once.</summary>
        Public Shared ReadOnly Transient As New IntPtr(-1)

        Public Shared Function Utf8(ByVal s As String) As Byte()
            Return Encoding.UTF8.GetBytes(s & ChrW(0))
        End Function

        Public Shared Function Text(ByVal p As IntPtr, Optional ByVal length As Integer = -1) As String
            If p = IntPtr.Zero Then Return Nothing
            If length < 0 Then
                length = 0
                Do While Marshal.ReadByte(p, length) <> 0
                    length += 1
                Loop
            End If
            Dim bytes(length - 1) As Byte
            Marshal.Copy(p, bytes, 0, length)
            Return Encoding.UTF8.GetString(bytes)
        End Function

        ''' <summary>
        ''' Orders two datetime texts as dates. SQL CE keeps datetime as a date, while the program
        ''' writes them as text literals (CStr of a Date); the column collation compares them so.
        ''' </summary>
        Public Shared ReadOnly DateCollation As CompareCallback = AddressOf CompareDates

        ''' <summary>
        ''' Text pairs that both parse with DateTime.TryParse under the current culture are ordered
        ''' as dates; if either fails to parse, the pair is ordered by ordinal comparison of the raw
        ''' text. SQL Server CE stores datetime as a native date value, so its ordering never
        ''' depends on the text form or the culture.
        ''' </summary>
        Private Shared Function CompareDates(ByVal arg As IntPtr, ByVal len1 As Integer, ByVal p1 As IntPtr, ByVal len2 As Integer, ByVal p2 As IntPtr) As Integer
            Dim s1 As String = Text(p1, len1), s2 As String = Text(p2, len2)
            Dim d1, d2 As DateTime
            If DateTime.TryParse(s1, d1) And DateTime.TryParse(s2, d2) Then Return d1.CompareTo(d2)
            Return String.CompareOrdinal(s1, s2)
        End Function
    End Class

End Namespace
