''' <summary>
''' Holds a search group's AND/OR operator with its own ID and its parent's ID, so groups can nest.
''' </summary>
Public Structure SearchParameterGroup
    Public Logical As LogicalOperationEnum
    Public ID As Long
    Public ParentID As Long

    Public Enum LogicalOperationEnum
        AndOperation = 0
        OrOperation

    End Enum
End Structure
