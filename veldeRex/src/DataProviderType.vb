''' <summary>
''' Lists three database provider kinds, with SQL Server numbered zero.
''' </summary>
Public Enum DataProviderType
    SQLSERVER = 0
    OLEDB
    ODBC
End Enum
