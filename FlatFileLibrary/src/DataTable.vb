' DataError records one flagged value: its row, column, value, row action and the rules that
' flagged it. DataTable is the abstract base for a data source. It keeps a list of columns to load
' without duplicates and a list of row actions indexed by row number, and it raises the Loading,
' Loaded, Validating and Validated events through protected On methods that subclasses call.
' Document and ValidationStart come from the Datasources container, so they give Nothing or the
' default date when the table has no container. Row actions must be added in row order, because
' AddAction only grows the outer list when rowIndex equals its current count.
Imports System.IO
Imports FlatFileLibrary.CustomGeneralFunctions
Imports System.Xml.XPath

Public Class DataError
    Private _column As DataColumn
    Private _value As String
    Private _row As Long
    Private _action As RowAction
    ''' <summary>
    ''' The list is created in the constructor, so Checks never returns Nothing and AddCheck needs
    ''' no null test.
    ''' </summary>
    Private _checks As List(Of IDataRule)

    Public Sub New()
        _checks = New List(Of IDataRule)
    End Sub


    Public Property Row() As Long
        Get
            Return _row
        End Get
        Set(ByVal value As Long)
            _row = value
        End Set
    End Property
    Public Property Column() As DataColumn
        Get
            Return _column
        End Get
        Set(ByVal value As DataColumn)
            _column = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property
    Public Property Action() As RowAction
        Get
            Return _action
        End Get
        Set(ByVal value As RowAction)
            _action = value
        End Set
    End Property
    ''' <summary>
    ''' Gets column checks.
    ''' </summary>
    Public ReadOnly Property Checks() As IEnumerable(Of IDataRule)
        Get
            Return _checks
        End Get
    End Property
    ''' <summary>
    ''' Adds a check to run list. 
    ''' </summary>
    Public Sub AddCheck(ByVal check As IDataRule)
        _checks.Add(check)
    End Sub

End Class
''' <summary>
''' Represents any data object 
''' </summary>
Public MustInherit Class DataTable
    Inherits Table

    Public Event Validated As EventHandler(Of FileValidatedEventArgs)
    Public Event Validating As EventHandler
    Public Event Loading As EventHandler
    Public Event Loaded As EventHandler
    ''' <summary>
    ''' The list is created on first use by AddColumnToLoad or the ColumnsToLoad getter.
    ''' </summary>
    Private _columns_load As List(Of DataColumn)
    ''' <summary>
    ''' The outer list is indexed by row number. An entry is Nothing for a row recorded without
    ''' actions, and otherwise holds that row's actions.
    ''' </summary>
    Private _row_actions As List(Of List(Of RowAction))

    Friend ReadOnly Property Document() As Xml.XmlDocument
        Get
            ' A table that is not attached to a container has no document.
            If Not Datasources Is Nothing Then
                Return Datasources.Document
            End If
            Return Nothing
        End Get
    End Property

    Protected Sub OnValidated(ByVal e As FileValidatedEventArgs)
        RaiseEvent Validated(Me, e)
    End Sub
    Protected Sub OnLoaded(ByVal e As EventArgs)
        RaiseEvent Loaded(Me, e)
    End Sub
    Protected Sub OnLoading(ByVal e As EventArgs)
        RaiseEvent Loading(Me, e)
    End Sub
    Protected Sub OnValidating(ByVal e As EventArgs)
        RaiseEvent Validating(Me, e)
    End Sub
    Public Sub ClearActions()
        If Not _row_actions Is Nothing Then _row_actions.Clear()
    End Sub
    Friend ReadOnly Property Actions() As List(Of List(Of RowAction))
        Get
            Return _row_actions
        End Get
    End Property
    ''' <summary>
    ''' Writes line into stream.
    ''' </summary>
    Public Overridable Sub WriteLine(ByVal stream As StreamReader, ByVal line As String)
        'Do nothing. 
    End Sub
    ''' <summary>
    ''' Tells if column with specified name already added to load. 
    ''' </summary>
    Public Overridable Function ColumnForLoadExists(ByVal name As String) As Boolean
        ' Or evaluates both sides, but VB compares a Nothing string as equal to "", so a Nothing
        ' name returns False without throwing.
        If name Is Nothing Or name = "" Then Return False
        For Each col As DataColumn In ColumnsToLoad
            If UCase(col.Name) = UCase(name) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Overridable Sub AddColumnToLoad(ByVal item As DataColumn)
        If _columns_load Is Nothing Then _columns_load = New List(Of DataColumn)
        ' Duplicates are found with the DataColumn = operator, which matches on table alias and
        ' full name, ignoring case. A column with an empty name never equals anything, so it is
        ' added again on each call.
        For Each col As DataColumn In _columns_load
            If col = item Then Return
        Next
        _columns_load.Add(item)
    End Sub

    Friend Sub ColumnsToLoadSort()
        ' The order comes from the default comparer of the element type. The list exists only
        ' after AddColumnToLoad or ColumnsToLoad has run.
        _columns_load.Sort()
    End Sub

    Public Overridable ReadOnly Property ColumnsToLoad() As IEnumerable(Of DataColumn)
        Get
            If _columns_load Is Nothing Then
                _columns_load = New List(Of DataColumn)
            End If
            Return _columns_load
        End Get
    End Property
    Public Shared Operator =(ByVal file1 As DataTable, ByVal file2 As DataTable) As Boolean
        ' Because a Nothing operand always gives False, even Nothing = Nothing is False.
        If file1 Is Nothing OrElse file2 Is Nothing Then
            Return False
        End If

        Return UCase(file1.AliasName) = UCase(file2.AliasName)
    End Operator
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is DataTable AndAlso Me = CType(obj, DataTable)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Tables with the same alias are equal, so they hash alike.
        Return UCase(AliasName & "").GetHashCode()
    End Function

    Public Shared Operator <>(ByVal file1 As DataTable, ByVal file2 As DataTable) As Boolean
        Return Not (file1 = file2)
    End Operator
    Default Public Property ColumnToLoad(ByVal name As String) As DataColumn
        Get
            ' The first name match, ignoring case, wins.
            For Each column As DataColumn In ColumnsToLoad
                If UCase(column.Name) = UCase(name) Then Return column
            Next
            Return Nothing
        End Get
        Set(ByVal value As DataColumn)
            ' The list entry itself is replaced, so the table loads value in its place.
            For index As Integer = 0 To ColumnsToLoad.Count - 1
                ' Every entry whose name matches is replaced, not only the first. If no name
                ' matches, the list is left unchanged and value is not added.
                If UCase(_columns_load(index).Name) = UCase(name) Then _columns_load(index) = value
            Next
        End Set
    End Property
    ''' <summary>
    ''' Gets link by lookup name. 
    ''' </summary>
    Public Function GetLink(ByVal lookup As String) As FileLink
        For Each linkitem As FileLink In Links
            ' This match is case-sensitive, unlike column name lookups.
            If lookup = linkitem.LookupName Then Return linkitem
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Sorts actions of the row. 
    ''' </summary>
    Public Sub SortActions(ByVal index As Integer)
        ' index must be a row already recorded by AddAction. A row stored as Nothing is skipped.
        If _row_actions(index) IsNot Nothing Then _row_actions(index).Sort()
    End Sub
    ''' <summary>
    ''' For example, with no rows yet, AddAction(a, 0) appends a new list holding a, and
    ''' AddAction(Nothing, 1) appends a Nothing slot. AddAction(b, 1) then replaces that slot with a
    ''' new list and adds b. A rowIndex above the count appends nothing, so the action is dropped.
    ''' </summary>
    Public Sub AddAction(ByVal action As RowAction, ByVal rowIndex As Integer)
        If _row_actions Is Nothing Then _row_actions = New List(Of List(Of RowAction))
        If _row_actions.Count = rowIndex Then
            If action Is Nothing Then
                _row_actions.Add(Nothing)
            Else
                _row_actions.Add(New List(Of RowAction))
            End If
        End If
        If action Is Nothing Then Exit Sub
        If _row_actions.Count > rowIndex Then
            If _row_actions(rowIndex) Is Nothing Then _
                _row_actions(rowIndex) = New List(Of RowAction)
            _row_actions(rowIndex).Add(action)
        End If
    End Sub
    Public ReadOnly Property HasActions(ByVal rowNumber As Integer) As Boolean
        Get
            If Me.HasActions Then
                ' rowNumber must lie within the recorded rows, because only the outer list's
                ' non-emptiness is checked before indexing.
                If _row_actions(rowNumber) Is Nothing Then
                    Return False
                End If
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property ValidationStart() As Date
        Get
            ' Nothing converts to the default Date value here.
            If Datasources Is Nothing Then Return Nothing
            Return Datasources.Start
        End Get
    End Property

    Public ReadOnly Property HasActions() As Boolean
        Get
            Return Not _row_actions Is Nothing AndAlso _row_actions.Count > 0
        End Get
    End Property
End Class
