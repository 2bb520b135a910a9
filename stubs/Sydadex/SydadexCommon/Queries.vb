' Stand-in for the maker's framework (Sydadex): linked queries over a catalog. A query names
' business items as [Table.Column]; a child query is linked to its parent by the parent's key
' columns, which the child's SQL always selects.
Imports System.Collections.ObjectModel
Imports Sydadex.Sql

Namespace Sydadex.Common
Public Interface ILinkedQuery
  Property Name As String
End Interface

Public Interface IContainer(Of T)
  Sub AddItem(item As T)
  Sub InsertItem(item As T, indexItem As T)
  Sub RemoveItem(item As T)
End Interface

''' <summary>A list of queries that IContainer changes.</summary>
Public MustInherit Class QueryContainer
  Implements IContainer(Of ILinkedQuery)

  Public Property Items As New LinkedQueryList(Me)

  Private Sub AddItem(item As ILinkedQuery) Implements IContainer(Of ILinkedQuery).AddItem
    Items.Add(item)
  End Sub

  ''' <summary>Puts item before indexItem, or last when indexItem is not there.</summary>
  Private Sub InsertItem(item As ILinkedQuery, indexItem As ILinkedQuery) Implements IContainer(Of ILinkedQuery).InsertItem
    Dim index = Items.IndexOf(indexItem)
    Items.Insert(If(index < 0, Items.Count, index), item)
  End Sub

  Private Sub RemoveItem(item As ILinkedQuery) Implements IContainer(Of ILinkedQuery).RemoveItem
    Items.Remove(item)
  End Sub
End Class

''' <summary>The queries of a container; each one added is linked to it.</summary>
Public Class LinkedQueryList
  Inherits Collection(Of LinkedQuery)

  Private ReadOnly _Container As QueryContainer

  Friend Sub New(container As QueryContainer)
    _Container = container
  End Sub

  Protected Overrides Sub InsertItem(index As Integer, item As LinkedQuery)
    item.Container = _Container
    MyBase.InsertItem(index, item)
  End Sub
End Class

<SDL("LINKED QUERIES")>
Public Class LinkedQueries
  Inherits QueryContainer

  Public Property Predicates As New List(Of PredicateBase)
  <NoSerialize> Public Property Catalog As ICommonCatalog
  ''' <summary>The report whose parameters the predicates may name.</summary>
  <NoSerialize> Public Property ParameterDependent As PrintableReport

  ''' <summary>Every query, each parent before its children.</summary>
  Public ReadOnly Property AllDescendants As IEnumerable(Of LinkedQuery)
    Get
      Return Items.SelectMany(AddressOf WithDescendants).ToList()
    End Get
  End Property

  Private Shared Function WithDescendants(query As LinkedQuery) As IEnumerable(Of LinkedQuery)
    Return {query}.Concat(query.Items.SelectMany(AddressOf WithDescendants))
  End Function

  ''' <summary>A query with a name no other query has; it is not added.</summary>
  Public Function NewQuery() As LinkedQuery
    Dim names = AllDescendants.Select(Function(q) q.Name).ToList()
    Dim n = 1
    While names.Contains("Query" & n)
      n += 1
    End While
    Return New LinkedQuery(Catalog) With {.Name = "Query" & n}
  End Function
End Class

<SDL("LINKED QUERY")>
Public Class LinkedQuery
  Inherits QueryContainer
  Implements ILinkedQuery

  Public Sub New()
  End Sub

  Public Sub New(cat As ICommonCatalog)
    _Catalog = cat
  End Sub

  Public Property Name As String Implements ILinkedQuery.Name
  Public Property Columns As New QueryColumns
  ''' <summary>The query or the query set whose item it is.</summary>
  Friend Property Container As QueryContainer
  Private _Catalog As ICommonCatalog

  Public ReadOnly Property Parent As LinkedQuery
    Get
      Return TryCast(Container, LinkedQuery)
    End Get
  End Property

  Public ReadOnly Property Owner As LinkedQueries
    Get
      Return If(TryCast(Container, LinkedQueries), Parent?.Owner)
    End Get
  End Property

  ''' <summary>Its query set's catalog, or the one it was made with.</summary>
  <NoSerialize> Public Property Catalog As ICommonCatalog
    Get
      Return If(Owner?.Catalog, _Catalog)
    End Get
    Set(value As ICommonCatalog)
      _Catalog = value
    End Set
  End Property

  Public ReadOnly Property ParentKeys As IEnumerable(Of QueryColumn)
    Get
      Return If(Parent?.Columns.Where(Function(c) c.IsKey), Enumerable.Empty(Of QueryColumn))
    End Get
  End Property

  ''' <summary>
  ''' The query in the catalog's language: its columns and the parent's keys, and the predicates
  ''' on its tables, with a parameter's value in place of its name.
  ''' </summary>
  Public Function SydadexSql() As String
    Dim columns = Me.Columns.Concat(ParentKeys.Where(Function(k) Not Me.Columns.Any(Function(c) c.AliasInterno = k.AliasInterno)))
    Dim sql = "SELECT " & String.Join(", ", columns.Select(Function(c) $"{c.SydadexExpression} AS ""{c.AliasInterno.Replace("""", """""")}"""))
    Dim tables = SqliteCatalog.ItemReferences(sql).Select(Function(r) r.Split("."c)(0)).ToList()
    Dim conditions = If(Owner?.Predicates, New List(Of PredicateBase)).
      Where(Function(p) tables.Contains(p.Column.Split("."c)(0), StringComparer.OrdinalIgnoreCase)).
      Select(Function(p) p.ToSydadexSql(Owner.ParameterDependent)).ToList()
    If conditions.Any() Then sql &= vbCrLf & "WHERE " & String.Join(" AND ", conditions)
    Return sql
  End Function

  Public Overrides Function ToString() As String
    Return Name
  End Function
End Class

Public Class QueryColumns
  Inherits ObservableCollection(Of QueryColumn)

  ''' <summary>The columns taken from business items; calculated ones are not dimensions.</summary>
  Public ReadOnly Property Dimensiones As IEnumerable(Of QueryColumn)
    Get
      Return Me.Where(Function(c) c.Item IsNot Nothing)
    End Get
  End Property

  Public Sub AddColumna(item As ICommonBusinessItem)
    If Not Me.Any(Function(c) c.Item = item.Id) Then Add(New QueryColumn With {.Name = item.Name, .Item = item.Id})
  End Sub
End Class

<SDL("QUERY COLUMN")>
Public Class QueryColumn
  Public Property Name As String
  ''' <summary>The business item, as Table.Column; Nothing for a calculated column.</summary>
  Public Property Item As String
  ''' <summary>A calculated column's expression, with business items as [Table.Column].</summary>
  Public Property Expression As String
  Public Property IsKey As Boolean

  ''' <summary>Taken from the business item, so one item has one alias in every query.</summary>
  Public ReadOnly Property AliasInterno As String
    Get
      Return If(Item?.Replace("."c, "_"c), Name)
    End Get
  End Property

  Public ReadOnly Property SydadexExpression As String
    Get
      Return If(Item Is Nothing, $"({Expression})", $"[{Item}]")
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return Name
  End Function
End Class

Public Enum PredicateOperator
  Equal
  NotEqual
  Greater
  Less
  Contains
End Enum

''' <summary>A filter on a business item: column, operator and value (or @Parameter).</summary>
<SDL("PREDICATE")>
Public Class PredicateBase
  Public Property Column As String
  Public Property [Operator] As PredicateOperator
  Public Property Value As String

  Public ReadOnly Property ParameterName As String
    Get
      Return If(Value IsNot Nothing AndAlso Value.StartsWith("@"), Value.Substring(1), Nothing)
    End Get
  End Property

  ''' <summary>The condition, its value as a quoted literal that the catalog passes as a parameter.</summary>
  Public Function ToSydadexSql(report As PrintableReport) As String
    Dim v = If(ParameterName Is Nothing, Value, report?.Parameters.FirstOrDefault(Function(p) String.Equals(p.Name, ParameterName, StringComparison.OrdinalIgnoreCase))?.Value)
    Dim literal = "'" & If(v, "").Replace("'", "''") & "'"
    Select Case [Operator]
      Case PredicateOperator.NotEqual : Return $"[{Column}] <> {literal}"
      Case PredicateOperator.Greater : Return $"[{Column}] > {literal}"
      Case PredicateOperator.Less : Return $"[{Column}] < {literal}"
      Case PredicateOperator.Contains : Return $"[{Column}] LIKE '%' || {literal} || '%'"
      Case Else : Return $"[{Column}] = {literal}"
    End Select
  End Function

  Public Overrides Function ToString() As String
    Return $"{Column} {[Operator]} {Value}"
  End Function
End Class
End Namespace
