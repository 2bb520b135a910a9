' Stand-in for the maker's framework (Sydadex): a catalog. Here a catalog is a SQLite database
' file: its tables are the business item folders and their columns the business items. The
' catalog's query language names items as [Table.Column] and has no FROM clause: the tables are
' joined through their foreign keys. Quoted values travel as SQL parameters.
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Sydadex.Common

Namespace Sydadex.Sql
Public Enum Languages
  Invariant
  English
  Spanish
End Enum

Public Interface ICommonBusinessItem
  ''' <summary>Table, or Table.Column.</summary>
  ReadOnly Property Id As String
  ReadOnly Property Name As String
  ReadOnly Property EsCarpeta As Boolean
  ReadOnly Property EsFiltro As Boolean
  ReadOnly Property Children As IEnumerable(Of ICommonBusinessItem)
End Interface

Public Interface ICommonCatalog
  ReadOnly Property Guid As Guid
  ReadOnly Property BusinessItems As IEnumerable(Of ICommonBusinessItem)
  Function ExecuteQuery(sydadexSql As String) As DataTable
  Function GetEmptyTable(sydadexSql As String) As DataTable
  Function TranspileSingle(sydadexSql As String) As String
  Function GetCatalogPreferredLanguage() As Languages
  Sub ChangeCatalogPreferredLanguage(language As Languages)
End Interface

Public Class BusinessItem
  Implements ICommonBusinessItem
  Public Property Id As String Implements ICommonBusinessItem.Id
  Public Property Name As String Implements ICommonBusinessItem.Name
  Public Property Children As IEnumerable(Of ICommonBusinessItem) = {} Implements ICommonBusinessItem.Children

  Public ReadOnly Property EsCarpeta As Boolean Implements ICommonBusinessItem.EsCarpeta
    Get
      Return Not Id.Contains(".")
    End Get
  End Property

  ''' <summary>A SQLite catalog has no stored filters.</summary>
  Public ReadOnly Property EsFiltro As Boolean Implements ICommonBusinessItem.EsFiltro
    Get
      Return False
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return Name
  End Function
End Class

Public Class SqliteCatalog
  Implements ICommonCatalog

  Private Shared ReadOnly ItemPattern As New Regex("\[(\w+)\.(\w+)\]")
  Private Shared ReadOnly LiteralPattern As New Regex("'(?:[^']|'')*'")
  Private ReadOnly _File As String
  Private _Language As Languages

  Public Sub New(location As FileLocation)
    _File = Path.GetFullPath(location.Localizator)
    If Not IO.File.Exists(_File) Then Throw New SydadexException($"The catalog '{_File}' does not exist")
  End Sub

  Public ReadOnly Property Guid As Guid Implements ICommonCatalog.Guid
    Get
      Return GuidOf(_File)
    End Get
  End Property

  ''' <summary>Taken from the file's full path, so one file is one catalog.</summary>
  Public Shared Function GuidOf(file As String) As Guid
    Using md5 = Cryptography.MD5.Create()
      Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(Path.GetFullPath(file).ToLowerInvariant())))
    End Using
  End Function

  Public Function GetCatalogPreferredLanguage() As Languages Implements ICommonCatalog.GetCatalogPreferredLanguage
    Return _Language
  End Function

  Public Sub ChangeCatalogPreferredLanguage(language As Languages) Implements ICommonCatalog.ChangeCatalogPreferredLanguage
    _Language = language
  End Sub

  Private Function Connect() As SqliteConnection
    Dim connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = _File, .Mode = SqliteOpenMode.ReadOnly}.ToString())
    connection.Open()
    Return connection
  End Function

  Private Function Read(sql As String, parameters As IDictionary(Of String, Object)) As DataTable
    Using connection = Connect(), command = connection.CreateCommand()
      command.CommandText = sql
      For Each p In parameters
        command.Parameters.AddWithValue(p.Key, p.Value)
      Next
      Using reader = command.ExecuteReader()
        Dim table As New DataTable
        For i = 0 To reader.FieldCount - 1
          table.Columns.Add(reader.GetName(i), GetType(Object))
        Next
        Dim values(reader.FieldCount - 1) As Object
        While reader.Read()
          reader.GetValues(values)
          table.Rows.Add(values)
        End While
        Return table
      End Using
    End Using
  End Function

  Public ReadOnly Property BusinessItems As IEnumerable(Of ICommonBusinessItem) Implements ICommonCatalog.BusinessItems
    Get
      Dim tables = Read("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name", New Dictionary(Of String, Object))
      Return tables.Rows.Cast(Of DataRow).Select(Function(t) New BusinessItem With {
        .Id = t(0), .Name = t(0),
        .Children = Read("SELECT name FROM pragma_table_info(@table)", New Dictionary(Of String, Object) From {{"@table", t(0)}}).
          Rows.Cast(Of DataRow).Select(Function(c) New BusinessItem With {.Id = $"{t(0)}.{c(0)}", .Name = c(0)}).ToList()}).ToList()
    End Get
  End Property

  ''' <summary>The business items that sydadexSql names, as Table.Column, in order.</summary>
  Public Shared Function ItemReferences(sydadexSql As String) As IEnumerable(Of String)
    Return ItemPattern.Matches(LiteralPattern.Replace(sydadexSql, "''")).Cast(Of Match).Select(Function(m) $"{m.Groups(1).Value}.{m.Groups(2).Value}").Distinct()
  End Function

  ''' <summary>SQLite SQL for sydadexSql; its quoted values become the parameters @p0, @p1...</summary>
  Private Function Transpile(sydadexSql As String, parameters As Dictionary(Of String, Object)) As String
    Dim sql = LiteralPattern.Replace(sydadexSql, Function(m)
                             Dim name = "@p" & parameters.Count
                             parameters(name) = m.Value.Substring(1, m.Value.Length - 2).Replace("''", "'")
                             Return name
                           End Function)
    Dim tables = ItemPattern.Matches(sql).Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    If tables.Count = 0 Then Throw New SydadexException("The query names no business item")
    Dim from As New StringBuilder($" FROM ""{tables(0)}""")
    For Each table In tables.Skip(1)
      from.Append($" JOIN ""{table}"" ON {JoinCondition(table, tables.TakeWhile(Function(t) t <> table))}")
    Next
    sql = ItemPattern.Replace(sql, """$1"".""$2""")
    Dim where = sql.IndexOf(vbCrLf & "WHERE ", StringComparison.Ordinal)
    Return If(where < 0, sql & from.ToString(), sql.Insert(where, from.ToString()))
  End Function

  ''' <summary>The foreign key between table and one of the tables joined before it.</summary>
  Private Function JoinCondition(table As String, joined As IEnumerable(Of String)) As String
    For Each other In joined
      For Each pair In {New String() {table, other}, New String() {other, table}}
        Dim keys = Read("SELECT ""from"", ""to"" FROM pragma_foreign_key_list(@child) WHERE ""table"" = @parent COLLATE NOCASE",
                New Dictionary(Of String, Object) From {{"@child", pair(0)}, {"@parent", pair(1)}})
        If keys.Rows.Count > 0 Then
          Return String.Join(" AND ", keys.Rows.Cast(Of DataRow).Select(Function(k) $"""{pair(0)}"".""{k(0)}"" = ""{pair(1)}"".""{k(1)}"""))
        End If
      Next
    Next
    Throw New SydadexException($"The table {table} is not related to {String.Join(", ", joined)}")
  End Function

  Public Function TranspileSingle(sydadexSql As String) As String Implements ICommonCatalog.TranspileSingle
    Return Transpile(sydadexSql, New Dictionary(Of String, Object))
  End Function

  Public Function ExecuteQuery(sydadexSql As String) As DataTable Implements ICommonCatalog.ExecuteQuery
    Dim parameters As New Dictionary(Of String, Object)
    Return Read(Transpile(sydadexSql, parameters), parameters)
  End Function

  Public Function GetEmptyTable(sydadexSql As String) As DataTable Implements ICommonCatalog.GetEmptyTable
    Dim parameters As New Dictionary(Of String, Object)
    Return Read($"SELECT * FROM ({Transpile(sydadexSql, parameters)}) LIMIT 0", parameters)
  End Function
End Class
End Namespace
