' Holds SqlDataAdapter objects under string names in a NameObjectCollectionBase, so callers can
' point every registered adapter at one connection or one transaction in a single pass. Callers
' register adapters through Add or Item. They then call UpdateConnections and EnrollTransaction,
' which walk the collection by index. The public adapter fields sit beside the collection and are
' not part of that walk.
Imports System.Data
Imports System.Data.SqlClient

Public Class DataAdapters
    Inherits System.Collections.Specialized.NameObjectCollectionBase

    ''' <summary>
    ''' These fields are separate from the named collection. Assigning one does not register it, so
    ''' UpdateConnections and EnrollTransaction skip it unless it is also passed to Add.
    ''' </summary>
    Public Accounts As SqlDataAdapter
    Public Contacts As SqlDataAdapter
    Public CustomerDetails As SqlDataAdapter
    Public Journal As SqlDataAdapter
    Public Transactions As SqlDataAdapter
    Public Entities As SqlDataAdapter
    Public EntityHistory As SqlDataAdapter
    Public BankAccounts As SqlDataAdapter
    Public CashDrawers As SqlDataAdapter
    Public ResidentBalanceTypes As SqlDataAdapter
    Public Users As SqlDataAdapter
    Public Products As SqlDataAdapter
    Public Preorders As SqlDataAdapter
    Public PriceLists As SqlDataAdapter
    Public Invoices As SqlDataAdapter
    Public InvoiceDetails As SqlDataAdapter
    Public ProductGroups As SqlDataAdapter
    Public ProductPricing As SqlDataAdapter
    Public Sites As SqlDataAdapter
    Public Stations As SqlDataAdapter
    Public Reconciles As SqlDataAdapter
    Public Restrictions As SqlDataAdapter
    Public RestrictionRules As SqlDataAdapter
    Public RestrictionLimits As SqlDataAdapter
    Public RestrictionAssignments As SqlDataAdapter
    Public VendorDetails As SqlDataAdapter
    Public VendorProducts As SqlDataAdapter
    Public AutoTransactions As SqlDataAdapter
    Public SavedTransactions As SqlDataAdapter
    Public InventoryDetails As SqlDataAdapter
    Public CustomerEntities As SqlDataAdapter
    Public CustomerProducts As SqlDataAdapter
    Public CustomerProductGroups As SqlDataAdapter
    Public PerDiem As SqlDataAdapter
    Public TransactionDetails As SqlDataAdapter
    Public ProductUPCs As SqlDataAdapter
    Public HandheldTransactions As SqlDataAdapter
    Public KitProducts As SqlDataAdapter

    ''' <summary>
    ''' BaseAdd appends even when Name is already present. A duplicate name leaves two entries: both
    ''' are rewired by the loops below, while Item returns the first.
    ''' </summary>
    Public Sub Add(ByVal Name As String, ByVal Adapter As IDbDataAdapter)
        MyBase.BaseAdd(Name, Adapter)
    End Sub
    Public Sub Remove(ByVal Name As String)
        ' BaseRemove drops every entry stored under that name, not just the first.
        MyBase.BaseRemove(Name)
    End Sub
    ''' <summary>
    ''' Get returns Nothing for an unknown name. Set replaces the first entry with that name, or
    ''' adds a new entry if none exists.
    ''' </summary>
    Public Property Item(ByVal Name As String) As IDbDataAdapter
        Get
            Return MyBase.BaseGet(Name)
        End Get
        Set(ByVal Value As IDbDataAdapter)
            MyBase.BaseSet(Name, Value)
        End Set
    End Property
    ''' <summary>
    ''' Each entry is converted to SqlDataAdapter, and all four of its commands must already exist.
    ''' An entry of another adapter type, or with a missing command, stops the loop partway, with
    ''' the entries before it already switched.
    ''' </summary>
    Public Function UpdateConnections(ByVal cn As IDbConnection)
        Dim d As SqlDataAdapter
        Dim i As Integer
        For i = 0 To Me.Count - 1
            d = MyBase.BaseGet(i)
            d.SelectCommand.Connection = cn
            d.InsertCommand.Connection = cn
            d.UpdateCommand.Connection = cn
            d.DeleteCommand.Connection = cn
        Next
    End Function
    ''' <summary>
    ''' Call after UpdateConnections with a transaction opened on that same connection, since
    ''' ADO.NET requires a command's transaction to belong to its connection. Passing Nothing clears
    ''' the transaction from every command.
    ''' </summary>
    Public Function EnrollTransaction(ByVal txn As IDbTransaction)
        Dim d As SqlDataAdapter
        Dim i As Integer
        For i = 0 To Me.Count - 1
            d = MyBase.BaseGet(i)
            d.SelectCommand.Transaction = txn
            d.InsertCommand.Transaction = txn
            d.UpdateCommand.Transaction = txn
            d.DeleteCommand.Transaction = txn
        Next
    End Function
End Class
