' Stand-in for the maker's WPF framework: the catalog selection and query properties panels and
' the calculated column dialog.
Namespace Sydadex.Wpf.Reports
' Picks a catalog file: a recent one, or one typed or browsed for.
Public Class PanelSeleccionCatalogo
  Inherits PanelBase

  Private ReadOnly _Ruta As New TextBox With {.Margin = New Thickness(4)}

  Public Sub New()
    Me.New(Nothing, Nothing)
  End Sub

  Public Sub New(location As FileLocation, guid As Guid?)
    MyBase.New(Literals.CatalogLocation)
    Dim recientes = RecentCatalog.Recientes()
    Dim lista As New ListBox With {.ItemsSource = recientes, .SelectedItem = recientes.FirstOrDefault(Function(r) r.Guid.Equals(guid))}
    _Ruta.Text = If(location, lista.SelectedItem?.Location)?.Localizator
    AddHandler lista.SelectionChanged, Sub() _Ruta.Text = lista.SelectedItem?.Location?.Localizator
    Dim examinar As New Button With {.Content = "...", .MinWidth = 24, .Margin = New Thickness(4)}
    AddHandler examinar.Click, Sub() _Ruta.Text = If(Elegir(New Microsoft.Win32.OpenFileDialog, "SQLite|*.db;*.db3;*.sqlite;*.sqlite3|*|*.*")?.FullName, _Ruta.Text)
    Content = Acoplar(Acoplar(examinar, Dock.Right, _Ruta), Dock.Bottom, lista)
    StartSize = New Size(520, 360)
  End Sub

  Public ReadOnly Property Catalog As ICommonCatalog
  Public ReadOnly Property SelectedCatalogLocation As FileLocation

  Public Overrides Function GuardarCambios() As Boolean
    If _Ruta.Text.IsNullOrEmpty() Then
      UserInteraction.Box(Literals.TheCatalogPathCannotBeLeftBlank)
      Return False
    End If
    Try
      Dim location = New FileInfo(_Ruta.Text.Trim()).ToFileLocation()
      _Catalog = New SqliteCatalog(location)
      _SelectedCatalogLocation = location
      Return True
    Catch ex As Exception
      UserInteraction.BoxWarning(ex.Message)
      Return False
    End Try
  End Function
End Class

Public Class PanelQueryPropertiesOptions
  Public Sub New(query As LinkedQuery)
    Me.Query = query
  End Sub

  Public ReadOnly Property Query As LinkedQuery
End Class

' Edits a copy of the query (its name); Query is that copy.
Public Class PanelQueryProperties
  Inherits PanelBase

  Private ReadOnly _Nombre As TextBox

  Public Sub New(options As PanelQueryPropertiesOptions)
    MyBase.New(Literals.Properties)
    Query = options.Query.SydadexClone()
    Dim f As New Formulario
    _Nombre = f.Campo(Literals.Name, Query.Name)
    Content = f
    StartSize = New Size(380, 0)
    IsHeightSizable = False
  End Sub

  Public ReadOnly Property Query As LinkedQuery

  Public Overrides Function GuardarCambios() As Boolean
    If String.IsNullOrWhiteSpace(_Nombre.Text) Then Return False
    Query.Name = _Nombre.Text.Trim()
    Return True
  End Function
End Class

Public NotInheritable Class MetodosColumnas
  ' Asks for a name and an expression (items as [Table.Column]) and adds that column.
  Public Shared Sub NuevaColumnaCalculada(columns As QueryColumns)
    Dim v = VentanaBase.PedirValores(Literals.NewCalculatedColumn, {Literals.Name, "Expression"}, {"", ""})
    If v Is Nothing OrElse String.IsNullOrWhiteSpace(v(0)) OrElse String.IsNullOrWhiteSpace(v(1)) Then Return
    columns.Add(New QueryColumn With {.Name = v(0).Trim(), .Expression = v(1).Trim()})
  End Sub
End Class
End Namespace
