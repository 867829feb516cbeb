''' <summary>
''' Describes one database column: its name, SqlDbType, primary-key and auto-increment flags, and
''' the matching .NET Type. The constructor requires all five values and stores them in private
''' fields. Each property is a plain read/write wrapper over its field with no validation, so a
''' Field can be changed after construction. Nothing here ties the SqlDbType and the .NET Type
''' together, so keeping them consistent is left to whoever builds the Field.
''' </summary>
Public Class Field

    Private _Fieldname As String = ""
    Private _Type As SqlDbType
    Private _IsPrimaryKey As Boolean = False
    Private _IsAutoIncrement As Boolean = False
    Private _VbType As Type

    Public Sub New(ByVal Fieldname As String, ByVal Type As SqlDbType, ByVal IsPrimaryKey As Boolean, ByVal IsAutoIncrement As Boolean, ByVal VbType As Type)
        _Fieldname = Fieldname
        _Type = Type
        _IsPrimaryKey = IsPrimaryKey
        _IsAutoIncrement = IsAutoIncrement
        _VbType = VbType
    End Sub

    Public Property FieldName() As String
        Get
            Return _Fieldname
        End Get
        Set(ByVal Value As String)
            _Fieldname = Value
        End Set
    End Property


    Public Property Type() As SqlDbType
        Get
            Return _Type
        End Get
        Set(ByVal Value As SqlDbType)
            _Type = Value
        End Set
    End Property

    Public Property IsPrimaryKey() As Boolean
        Get
            Return _IsPrimaryKey
        End Get
        Set(ByVal Value As Boolean)
            _IsPrimaryKey = Value
        End Set
    End Property

    Public Property IsAutoIncrement() As Boolean
        Get
            Return _IsAutoIncrement
        End Get
        Set(ByVal Value As Boolean)
            _IsAutoIncrement = Value
        End Set
    End Property

    Public Property VbType() As Type
        Get
            Return _VbType
        End Get
        Set(ByVal Value As Type)
            _VbType = Value
        End Set
    End Property

End Class
