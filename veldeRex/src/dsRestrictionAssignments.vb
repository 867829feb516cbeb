' Defines a typed DataSet holding one table, RestrictionAssignments, whose rows carry an
' auto-numbered key, three integer IDs, two dates, a Boolean flag and a comment. The outer class
' builds the table in its constructor and keeps a cached reference to it, which InitVars refreshes
' after cloning or when a table or relation is removed. The nested table class creates the
' columns, caches each in a field, and produces typed rows whose properties read and write through
' those cached columns. Base row events are re-raised as typed events carrying the row and its
' DataRowAction.
Option Strict Off
Option Explicit On

Public Class dsRestrictionAssignments
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Cached table reference behind the RestrictionAssignments property; InitClass sets it, and
    ''' InitVars rebinds it by table name.
    ''' </summary>
    Private tableRestrictionAssignments As RestrictionAssignmentsDataTable

    Public Sub New()
        MyBase.New()
        InitClass()
        ' One handler serves both collections, so removing either a table or a relation re-runs
        ' InitVars and keeps the cached table field from pointing at a table no longer in Tables.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf SchemaChanged
        AddHandler Tables.CollectionChanged, schemaChangedHandler
        AddHandler Relations.CollectionChanged, schemaChangedHandler
    End Sub

    Public ReadOnly Property RestrictionAssignments() As RestrictionAssignmentsDataTable
        Get
            Return Me.tableRestrictionAssignments
        End Get
    End Property

    Public Overrides Function Clone() As DataSet
        ' The cast relies on the base clone being an instance of this class; InitVars then rebinds
        ' the cached field to the clone's own table, so the clone's property does not return the
        ' original's table.
        Dim cln As dsRestrictionAssignments = CType(MyBase.Clone, dsRestrictionAssignments)
        cln.InitVars()
        Return cln
    End Function

    ''' <summary>
    ''' Returning False here and in ShouldSerializeRelations keeps design-time serialization from
    ''' writing out the Tables and Relations collections.
    ''' </summary>
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    Friend Sub InitVars()
        ' The lookup is by name: with no table called RestrictionAssignments the field becomes
        ' Nothing and the table-level InitVars is skipped, while a same-named table of another
        ' type makes CType throw InvalidCastException.
        Me.tableRestrictionAssignments = CType(Me.Tables("RestrictionAssignments"), RestrictionAssignmentsDataTable)
        If Not (Me.tableRestrictionAssignments Is Nothing) Then
            Me.tableRestrictionAssignments.InitVars()
        End If
    End Sub

    ''' <summary>
    ''' Sets the DataSet-wide settings before creating and adding the single table; the table takes
    ''' on this Locale and CaseSensitive when it joins the set.
    ''' </summary>
    Private Sub InitClass()
        Me.DataSetName = "dsRestrictionAssignments"
        Me.Prefix = ""
        Me.Namespace = "http://www.tempuri.org/dsRestrictionAssignments.xsd"
        ' A fixed culture keeps string sorting and comparison the same on every machine instead of
        ' following the current culture.
        Me.Locale = New System.Globalization.CultureInfo("en-US")
        ' String comparisons in Select, sorting and any unique constraint on a string column
        ' ignore case, so "abc" and "ABC" compare equal.
        Me.CaseSensitive = False
        Me.EnforceConstraints = True
        Me.tableRestrictionAssignments = New RestrictionAssignmentsDataTable
        Me.Tables.Add(Me.tableRestrictionAssignments)
    End Sub

    Private Function ShouldSerializeRestrictionAssignments() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Only removals trigger a refresh; adding a table or relation leaves the cached fields as they
    ''' are.
    ''' </summary>
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        If e.Action = System.ComponentModel.CollectionChangeAction.Remove Then
            Me.InitVars()
        End If
    End Sub

    Public Delegate Sub RestrictionAssignmentsRowChangeEventHandler(ByVal sender As Object, ByVal e As RestrictionAssignmentsRowChangeEvent)

    ''' <summary>
    ''' The attribute makes the debugger step over this class's members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Class RestrictionAssignmentsDataTable
        Inherits System.Data.DataTable
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Cached column references used by the row properties; InitClass fills them when building
        ''' the schema and InitVars refills them by column name.
        ''' </summary>
        Private columnRestrictionAssignmentID As System.Data.DataColumn
        Private columnRestrictionID As System.Data.DataColumn
        Private columnEntityID As System.Data.DataColumn
        Private columnUserID As System.Data.DataColumn
        Private columnDateAssigned As System.Data.DataColumn
        Private columnDateRemove As System.Data.DataColumn
        Private columnIsAutoRemove As System.Data.DataColumn
        Private columnComment As System.Data.DataColumn

        Friend Sub New()
            MyBase.New("RestrictionAssignments")
            InitClass()
        End Sub

        ''' <summary>
        ''' Copies settings from an existing table, taking CaseSensitive, Locale and Namespace only
        ''' where they differ from the source's DataSet; table.DataSet is dereferenced, so the
        ''' source must belong to a DataSet.
        ''' </summary>
        Friend Sub New(ByVal table As System.Data.DataTable)
            MyBase.New(table.TableName)
            If table.CaseSensitive <> table.DataSet.CaseSensitive Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by name, so a table and DataSet both on "en-US" count as equal
            ' and the Locale is not set explicitly.
            If table.Locale.ToString <> table.DataSet.Locale.ToString Then
                Me.Locale = table.Locale
            End If
            If table.Namespace <> table.DataSet.Namespace Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
            Me.DisplayExpression = table.DisplayExpression
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                ' Rows.Count includes rows marked Deleted until changes are accepted, so this can
                ' exceed the number of live rows.
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' The column properties are Friend so the row class can index its values by column object
        ''' rather than by name.
        ''' </summary>
        Friend ReadOnly Property RestrictionAssignmentIDColumn() As System.Data.DataColumn
            Get
                Return Me.columnRestrictionAssignmentID
            End Get
        End Property

        Friend ReadOnly Property RestrictionIDColumn() As System.Data.DataColumn
            Get
                Return Me.columnRestrictionID
            End Get
        End Property

        Friend ReadOnly Property EntityIDColumn() As System.Data.DataColumn
            Get
                Return Me.columnEntityID
            End Get
        End Property

        Friend ReadOnly Property UserIDColumn() As System.Data.DataColumn
            Get
                Return Me.columnUserID
            End Get
        End Property

        Friend ReadOnly Property DateAssignedColumn() As System.Data.DataColumn
            Get
                Return Me.columnDateAssigned
            End Get
        End Property

        Friend ReadOnly Property DateRemoveColumn() As System.Data.DataColumn
            Get
                Return Me.columnDateRemove
            End Get
        End Property

        Friend ReadOnly Property IsAutoRemoveColumn() As System.Data.DataColumn
            Get
                Return Me.columnIsAutoRemove
            End Get
        End Property

        Friend ReadOnly Property CommentColumn() As System.Data.DataColumn
            Get
                Return Me.columnComment
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As RestrictionAssignmentsRow
            Get
                ' index is a position in Rows, from 0 to Count - 1; anything outside that range
                ' throws.
                Return CType(Me.Rows(index), RestrictionAssignmentsRow)
            End Get
        End Property

        ''' <summary>
        ''' These four events are raised by the OnRow overrides below, after the base DataTable has
        ''' raised its own matching event.
        ''' </summary>
        Public Event RestrictionAssignmentsRowChanged As RestrictionAssignmentsRowChangeEventHandler

        Public Event RestrictionAssignmentsRowChanging As RestrictionAssignmentsRowChangeEventHandler

        Public Event RestrictionAssignmentsRowDeleted As RestrictionAssignmentsRowChangeEventHandler

        Public Event RestrictionAssignmentsRowDeleting As RestrictionAssignmentsRowChangeEventHandler

        ''' <summary>
        ''' The row must come from this table's NewRestrictionAssignmentsRow and not already be in a
        ''' table, or Rows.Add throws.
        ''' </summary>
        Public Overloads Sub AddRestrictionAssignmentsRow(ByVal row As RestrictionAssignmentsRow)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddRestrictionAssignmentsRow(ByVal RestrictionID As Integer, ByVal EntityID As Integer, ByVal UserID As Integer, ByVal DateAssigned As Date, ByVal DateRemove As Date, ByVal IsAutoRemove As Boolean, ByVal Comment As String) As RestrictionAssignmentsRow
            Dim rowRestrictionAssignmentsRow As RestrictionAssignmentsRow = CType(Me.NewRow, RestrictionAssignmentsRow)
            ' The values follow the column order set in InitClass; Nothing in the first slot lets
            ' AutoIncrement assign RestrictionAssignmentID, so with the default seed 0 and step 1
            ' the first row added gets 0 and the next gets 1. Comment disallows nulls, so an empty
            ' comment must be passed as an empty string.
            rowRestrictionAssignmentsRow.ItemArray = New Object() {Nothing, RestrictionID, EntityID, UserID, DateAssigned, DateRemove, IsAutoRemove, Comment}
            Me.Rows.Add(rowRestrictionAssignmentsRow)
            Return rowRestrictionAssignmentsRow
        End Function

        Public Function FindByRestrictionAssignmentID(ByVal RestrictionAssignmentID As Integer) As RestrictionAssignmentsRow
            ' Find searches the primary key that InitClass declares on RestrictionAssignmentID and
            ' returns Nothing when no row has that value.
            Return CType(Me.Rows.Find(New Object() {RestrictionAssignmentID}), RestrictionAssignmentsRow)
        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Lets For Each run straight over the table; it yields the Rows items, deleted rows
            ' included.
            Return Me.Rows.GetEnumerator
        End Function

        Public Overrides Function Clone() As DataTable
            ' As with the DataSet clone, InitVars points the column fields at the clone's own
            ' columns instead of the original's.
            Dim cln As RestrictionAssignmentsDataTable = CType(MyBase.Clone, RestrictionAssignmentsDataTable)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' A name not found in Columns leaves that field Nothing, and any row property using it
        ''' then fails.
        ''' </summary>
        Friend Sub InitVars()
            Me.columnRestrictionAssignmentID = Me.Columns("RestrictionAssignmentID")
            Me.columnRestrictionID = Me.Columns("RestrictionID")
            Me.columnEntityID = Me.Columns("EntityID")
            Me.columnUserID = Me.Columns("UserID")
            Me.columnDateAssigned = Me.Columns("DateAssigned")
            Me.columnDateRemove = Me.Columns("DateRemove")
            Me.columnIsAutoRemove = Me.Columns("IsAutoRemove")
            Me.columnComment = Me.Columns("Comment")
        End Sub

        ''' <summary>
        ''' The columns are added in the order that AddRestrictionAssignmentsRow relies on for its
        ''' ItemArray.
        ''' </summary>
        Private Sub InitClass()
            Me.columnRestrictionAssignmentID = New System.Data.DataColumn("RestrictionAssignmentID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnRestrictionAssignmentID)
            Me.columnRestrictionID = New System.Data.DataColumn("RestrictionID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnRestrictionID)
            Me.columnEntityID = New System.Data.DataColumn("EntityID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnEntityID)
            Me.columnUserID = New System.Data.DataColumn("UserID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnUserID)
            Me.columnDateAssigned = New System.Data.DataColumn("DateAssigned", GetType(System.DateTime), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnDateAssigned)
            Me.columnDateRemove = New System.Data.DataColumn("DateRemove", GetType(System.DateTime), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnDateRemove)
            Me.columnIsAutoRemove = New System.Data.DataColumn("IsAutoRemove", GetType(System.Boolean), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnIsAutoRemove)
            Me.columnComment = New System.Data.DataColumn("Comment", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnComment)
            ' The final True makes this constraint the table's primary key, which
            ' FindByRestrictionAssignmentID depends on.
            Me.Constraints.Add(New System.Data.UniqueConstraint("Constraint1", New System.Data.DataColumn() {Me.columnRestrictionAssignmentID}, True))
            Me.columnRestrictionAssignmentID.AutoIncrement = True
            Me.columnRestrictionAssignmentID.AllowDBNull = False
            ' With ReadOnly set, the ID can still be written on a detached row, but once the row
            ' is in the table any write through the RestrictionAssignmentID setter throws.
            Me.columnRestrictionAssignmentID.ReadOnly = True
            Me.columnRestrictionAssignmentID.Unique = True
            ' Every column rejects DBNull, so adding a row with any value left unset throws when
            ' the row is added.
            Me.columnRestrictionID.AllowDBNull = False
            Me.columnEntityID.AllowDBNull = False
            Me.columnUserID.AllowDBNull = False
            Me.columnDateAssigned.AllowDBNull = False
            Me.columnDateRemove.AllowDBNull = False
            Me.columnIsAutoRemove.AllowDBNull = False
            Me.columnComment.AllowDBNull = False
        End Sub

        Public Function NewRestrictionAssignmentsRow() As RestrictionAssignmentsRow
            ' Returns a detached row; it joins the table only when passed to
            ' AddRestrictionAssignmentsRow.
            Return CType(Me.NewRow, RestrictionAssignmentsRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            ' Making NewRow build RestrictionAssignmentsRow instances is what lets every CType to
            ' the typed row in this class succeed.
            Return New RestrictionAssignmentsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As System.Type
            Return GetType(RestrictionAssignmentsRow)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
            ' The base call runs first, so handlers of the plain RowChanged event see the change
            ' before the typed event fires.
            MyBase.OnRowChanged(e)
            RaiseEvent RestrictionAssignmentsRowChanged(Me, New RestrictionAssignmentsRowChangeEvent(CType(e.Row, RestrictionAssignmentsRow), e.Action))
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent RestrictionAssignmentsRowChanging(Me, New RestrictionAssignmentsRowChangeEvent(CType(e.Row, RestrictionAssignmentsRow), e.Action))
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent RestrictionAssignmentsRowDeleted(Me, New RestrictionAssignmentsRowChangeEvent(CType(e.Row, RestrictionAssignmentsRow), e.Action))
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent RestrictionAssignmentsRowDeleting(Me, New RestrictionAssignmentsRowChangeEvent(CType(e.Row, RestrictionAssignmentsRow), e.Action))
        End Sub

        Public Sub RemoveRestrictionAssignmentsRow(ByVal row As RestrictionAssignmentsRow)
            ' Rows.Remove deletes and accepts in one step, so the row disappears outright instead
            ' of staying behind marked Deleted.
            Me.Rows.Remove(row)
        End Sub
    End Class

    ''' <summary>
    ''' Typed row whose properties cast values to their column types.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Class RestrictionAssignmentsRow
        Inherits System.Data.DataRow

        ''' <summary>
        ''' The owning table, cached in the constructor so each property can reach its column
        ''' without recasting Table.
        ''' </summary>
        Private tableRestrictionAssignments As RestrictionAssignmentsDataTable

        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableRestrictionAssignments = CType(Me.Table, RestrictionAssignmentsDataTable)
        End Sub

        Public Property RestrictionAssignmentID() As Integer
            Get
                ' Reading a column still holding DBNull, as on a new row not yet filled in, makes
                ' the cast throw InvalidCastException.
                Return CType(Me(Me.tableRestrictionAssignments.RestrictionAssignmentIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me(Me.tableRestrictionAssignments.RestrictionAssignmentIDColumn) = Value
            End Set
        End Property

        Public Property RestrictionID() As Integer
            Get
                Return CType(Me(Me.tableRestrictionAssignments.RestrictionIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me(Me.tableRestrictionAssignments.RestrictionIDColumn) = Value
            End Set
        End Property

        Public Property EntityID() As Integer
            Get
                Return CType(Me(Me.tableRestrictionAssignments.EntityIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me(Me.tableRestrictionAssignments.EntityIDColumn) = Value
            End Set
        End Property

        Public Property UserID() As Integer
            Get
                Return CType(Me(Me.tableRestrictionAssignments.UserIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me(Me.tableRestrictionAssignments.UserIDColumn) = Value
            End Set
        End Property

        Public Property DateAssigned() As Date
            Get
                Return CType(Me(Me.tableRestrictionAssignments.DateAssignedColumn), Date)
            End Get
            Set(ByVal Value As Date)
                Me(Me.tableRestrictionAssignments.DateAssignedColumn) = Value
            End Set
        End Property

        Public Property DateRemove() As Date
            Get
                Return CType(Me(Me.tableRestrictionAssignments.DateRemoveColumn), Date)
            End Get
            Set(ByVal Value As Date)
                Me(Me.tableRestrictionAssignments.DateRemoveColumn) = Value
            End Set
        End Property

        Public Property IsAutoRemove() As Boolean
            Get
                Return CType(Me(Me.tableRestrictionAssignments.IsAutoRemoveColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.tableRestrictionAssignments.IsAutoRemoveColumn) = Value
            End Set
        End Property

        Public Property Comment() As String
            Get
                ' As with the other getters, a DBNull value fails the cast instead of returning
                ' Nothing or an empty string.
                Return CType(Me(Me.tableRestrictionAssignments.CommentColumn), String)
            End Get
            Set(ByVal Value As String)
                Me(Me.tableRestrictionAssignments.CommentColumn) = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Event data for the four typed row events, holding the affected row and the action reported
    ''' by the base event.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Class RestrictionAssignmentsRowChangeEvent
        Inherits System.EventArgs

        Private eventRow As RestrictionAssignmentsRow
        Private eventAction As System.Data.DataRowAction

        ''' <summary>
        ''' action is the DataRowAction from the base event, such as Add, Change or Delete.
        ''' </summary>
        Public Sub New(ByVal row As RestrictionAssignmentsRow, ByVal action As System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As RestrictionAssignmentsRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
