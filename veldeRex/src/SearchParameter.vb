Option Strict On 
''' <summary>
''' One search criterion. It can add a WHERE test, an ORDER BY column and an extra FROM table, all
''' belonging to group GroupID.
''' </summary>
Public Class SearchParameter
    Public ParamName As String
    Public ParamValue As Object
    Public WhereTest As ParamTestEnum
    Public TestPriority As Long
    Public OrderCriteria As OrderCriteriaEnum
    Public JoinCriteria As JoinCriteriaEnum
    Public GroupID As Long
    Public Index As Long

    ''' <summary>
    ''' Must stay in step with WhereString. Every test whose text contains an @ placeholder must
    ''' return True here, or the command runs without that parameter.
    ''' </summary>
    Public Function IsParameter() As Boolean
        'returns true if this search paramater is a simple comparision test (not another table
        'join, no tests against multiple records
        IsParameter = False
        Select Case Me.WhereTest
            Case SearchParameter.ParamTestEnum.Equal : IsParameter = True
            Case SearchParameter.ParamTestEnum.NoTest : IsParameter = False
            Case SearchParameter.ParamTestEnum.NotEqual : IsParameter = True
            Case SearchParameter.ParamTestEnum.GreaterThan : IsParameter = True
            Case SearchParameter.ParamTestEnum.LessThan : IsParameter = True
            Case SearchParameter.ParamTestEnum.NotNull : IsParameter = False
            Case SearchParameter.ParamTestEnum.Null : IsParameter = False
            Case SearchParameter.ParamTestEnum.Passthrough : IsParameter = False
            Case SearchParameter.ParamTestEnum.GreaterThanOrEqual : IsParameter = True
            Case SearchParameter.ParamTestEnum.LessThanOrEqual : IsParameter = True
            Case SearchParameter.ParamTestEnum.LikeString : IsParameter = True
        End Select
    End Function

    ''' <summary>
    ''' Null, NotNull and Passthrough count as WHERE terms even though they take no parameter.
    ''' </summary>
    Public Function IsWhereClause() As Boolean
        If Me.WhereTest = ParamTestEnum.NoTest Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsOrderBy() As Boolean
        If Me.OrderCriteria = OrderCriteriaEnum.None Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsJoin() As Boolean
        'returns true if this search paramater is a table to add to the SQL From list
        If Me.JoinCriteria = JoinCriteriaEnum.AddTable Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function FromString() As String
        'return the string describing the FROM part of the SQL
        Select Case Me.JoinCriteria
            Case JoinCriteriaEnum.AddTable
                Return " " & Me.ParamName & " "
            Case Else
                Return ""
        End Select
    End Function

    Public Function WhereString() As String
        'return the string describing this parameters SQL where clause
        'The string will use the NEXT parameter name to check against.  It is 
        'expected that any fields that need to be tested against themselves, or another
        'field, rather than a plain paramater value, will contact the called and use the 
        'field name the NEXT parameter is checking against.
        Select Case Me.WhereTest
            Case ParamTestEnum.NoTest : Return ""
            Case ParamTestEnum.Equal : Return " (" & Me.ParamName & " = @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.NotEqual : Return " (" & Me.ParamName & " <> @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.GreaterThan : Return " (" & Me.ParamName & " > @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.GreaterThanOrEqual : Return " (" & Me.ParamName & " >= @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.LessThan : Return " (" & Me.ParamName & " < @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.LessThanOrEqual : Return " (" & Me.ParamName & " <= @" & Me.ParamName & Me.Index.ToString & ") "
            Case ParamTestEnum.NotNull : Return " (" & Me.ParamName & " IS NOT NULL ) "
            Case ParamTestEnum.Null : Return " (" & Me.ParamName & " IS NULL ) "
            Case ParamTestEnum.Passthrough : Return " (" & Me.ParamName & ") "
            ' No wildcards are added, so ParamValue must carry its own % or _.
            Case ParamTestEnum.LikeString : Return " (" & Me.ParamName & " LIKE @" & Me.ParamName & Me.Index.ToString & ") "
        End Select
    End Function

    Public Function OrderString() As String
        'return the string describing this parameters SQL order by clause
        'NOTE: It is not expected that the string will use the NEXT parameter name to check against.  
        'Each parameter gets its own orderby group
        Select Case Me.OrderCriteria
            Case OrderCriteriaEnum.None : Return ""
            Case OrderCriteriaEnum.Ascending : Return " " & Me.ParamName & " ASC "
            Case OrderCriteriaEnum.Descending : Return " " & Me.ParamName & " DESC "
        End Select
    End Function

#Region "Enumerations"
    ''' <summary>
    ''' NoTest is 0, the default. A parameter whose WhereTest is never set adds no WHERE term, just
    ''' as OrderCriteria and JoinCriteria default to None.
    ''' </summary>
    Public Enum ParamTestEnum
        NoTest
        Equal
        NotEqual
        GreaterThan
        LessThan
        NotNull
        Null
        Passthrough
        GreaterThanOrEqual
        LessThanOrEqual
        LikeString
    End Enum

    Public Enum OrderCriteriaEnum
        None
        Ascending
        Descending
    End Enum

    Public Enum JoinCriteriaEnum
        None
        AddTable
    End Enum
#End Region
End Class
