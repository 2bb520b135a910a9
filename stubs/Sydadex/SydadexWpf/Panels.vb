' Stand-in for the maker's WPF framework: panels and the dialog that holds them (PanelBase,
' VentanaBase), the values, execution, parameters and wait windows, and LocationItem.
Namespace Sydadex.Wpf.Paneles
Public Class PanelBase
  Inherits UserControl

  Public Sub New(title As String)
    Me.Title = title
  End Sub

  Public Property Title As String
  Public Property StartSize As New Size(500, 400)
  Public Property IsHeightSizable As Boolean = True
  Public Property IsWidthSizable As Boolean = True
  Public Property MostrarBtnAceptar As Boolean = True
  Public Property MostrarBtnCancelar As Boolean = True
  Public Property AcceptIconVisible As Boolean = True
  Public ReadOnly Property ViewModelClon As ViewModelClon

  ' Runs on accept; False keeps the window open.
  Public Overridable Function GuardarCambios() As Boolean
    Return True
  End Function

  ' Edits go to the model at once: autoSave is always on here.
  Public Sub EstablecerViewModel(model As Object, autoSave As Boolean)
    _ViewModelClon = New ViewModelClon(Me, model)
    DataContext = _ViewModelClon
  End Sub
End Class

Public NotInheritable Class VentanaBase
  ' The panel in a modal window; True when accepted.
  Public Shared Function MostrarVentana(panel As PanelBase) As Boolean
    Dim w As New Window With {.Title = panel.Title, .Width = panel.StartSize.Width, .Height = panel.StartSize.Height, .ShowInTaskbar = False,
      .WindowStartupLocation = WindowStartupLocation.CenterOwner, .Owner = Application.Current?.Windows.OfType(Of Window).FirstOrDefault(Function(x) x.IsActive)}
    If Not panel.IsWidthSizable Then w.MinWidth = w.Width : w.MaxWidth = w.Width
    ' A height that is not sizable, or not given, is the panel's own.
    If Not panel.IsHeightSizable OrElse Not panel.StartSize.Height > 0 Then w.SizeToContent = SizeToContent.Height
    If Not panel.IsHeightSizable Then AddHandler w.ContentRendered, Sub() w.MaxHeight = w.ActualHeight
    Dim ok As New Button With {.Content = If(panel.AcceptIconVisible, ChrW(&H2714) & " OK", "OK"), .IsDefault = True, .IsEnabled = panel.MostrarBtnAceptar}
    Dim cancel As New Button With {.Content = "Cancel", .IsCancel = True, .IsEnabled = panel.MostrarBtnCancelar}
    AddHandler ok.Click, Sub()
      Try
        If panel.GuardarCambios() Then w.DialogResult = True
      Catch ex As SydadexException ' such as a catalog that can't be opened: the panel stays
        UserInteraction.BoxWarning(ex.Message)
      End Try
    End Sub
    Dim botones As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
    For Each b In {ok, cancel}
      b.MinWidth = 80
      b.Margin = New Thickness(4)
      b.Visibility = If(b.IsEnabled, Visibility.Visible, Visibility.Collapsed)
      botones.Children.Add(b)
    Next
    w.Content = Acoplar(botones, Dock.Bottom, panel)
    Return w.ShowDialog().GetValueOrDefault()
  End Function

  ' One text per label; Nothing when cancelled.
  Friend Shared Function PedirValores(titulo As String, etiquetas As String(), valores As String()) As String()
    Dim f As New Formulario
    Dim cajas = etiquetas.Select(Function(e, i) f.Campo(e, valores(i))).ToList()
    Dim ok = MostrarVentana(New PanelBase(titulo) With {.Content = f, .StartSize = New Size(420, 0), .IsHeightSizable = False})
    Return If(ok, cajas.Select(Function(c) c.Text).ToArray(), Nothing)
  End Function
End Class

Friend Module Vistas
  ' side docked at one side of rest.
  Friend Function Acoplar(side As UIElement, d As Dock, rest As UIElement) As DockPanel
    Dim dp As New DockPanel
    DockPanel.SetDock(side, d)
    dp.Children.Add(side)
    dp.Children.Add(rest)
    Return dp
  End Function
End Module

' Rows of a label and a text box.
Friend Class Formulario
  Inherits Grid

  Public Sub New()
    Margin = New Thickness(8)
    ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
    ColumnDefinitions.Add(New ColumnDefinition)
  End Sub

  Public Function Campo(etiqueta As String, valor As String) As TextBox
    RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
    Dim l As New TextBlock With {.Text = etiqueta, .VerticalAlignment = VerticalAlignment.Center}
    Dim t As New TextBox With {.Text = valor, .Margin = New Thickness(4)}
    SetRow(l, RowDefinitions.Count - 1)
    SetRow(t, RowDefinitions.Count - 1)
    SetColumn(t, 1)
    Children.Add(l)
    Children.Add(t)
    Return t
  End Function
End Class

Public NotInheritable Class PanelValores
  ' The rows of a query in a grid.
  Public Shared Sub Mostrar(cat As ICommonCatalog, sydadexSql As String)
    Dim tabla As DataTable
    Try
      tabla = cat.ExecuteQuery(sydadexSql)
    Catch ex As Exception
      UserInteraction.BoxWarning(ex.Message)
      Return
    End Try
    VentanaBase.MostrarVentana(New PanelBase(Literals.ShowValues) With {.StartSize = New Size(700, 450), .MostrarBtnCancelar = False,
      .Content = New DataGrid With {.ItemsSource = tabla.DefaultView, .IsReadOnly = True}})
  End Sub
End Class

Public NotInheritable Class PanelEjecucion
  ' Runs the action behind a wait window, then tells how it ended.
  Public Shared Sub ShowDialog(action As EngineAction, context As EngineContext, closeWhenDone As Boolean)
    Try
      VentanaEspera.MostrarDialogo(New WaitWindowOptions With {.Header = action.ToString(), .Action = Sub() action.Invoke(context), .ThrowExecutionExceptions = True})
      UserInteraction.Box($"{action}: done")
    Catch ex As Exception
      UserInteraction.BoxWarning($"{action}: {ex.Message}")
    End Try
  End Sub
End Class

Public NotInheritable Class PanelConfigurarParametros
  ' Edits the parameters' values; True when there are none or they were accepted.
  Public Shared Function ShowIfNeeded(report As PrintableReport, parameters As IEnumerable(Of Parameter), cat As ICommonCatalog) As Boolean
    Dim lista = parameters.EmptyIfNull().ToList()
    If lista.Count = 0 Then Return True
    Dim v = VentanaBase.PedirValores("Parameters", lista.Select(Function(p) p.Name).ToArray(), lista.Select(Function(p) p.Value).ToArray())
    For i = 0 To If(v Is Nothing, -1, lista.Count - 1)
      lista(i).Value = v(i)
    Next
    Return v IsNot Nothing
  End Function
End Class

Public Class WaitWindowOptions
  Public Property Header As String
  Public Property Action As Action
  Public Property ThrowExecutionExceptions As Boolean
End Class

Public NotInheritable Class VentanaEspera
  ' Runs the action while a small window says to wait; its exception is thrown again (ThrowExecutionExceptions is always on here).
  Public Shared Sub MostrarDialogo(options As WaitWindowOptions)
    Dim w As New Window With {.Title = options.Header, .SizeToContent = SizeToContent.WidthAndHeight, .WindowStyle = WindowStyle.ToolWindow,
      .WindowStartupLocation = WindowStartupLocation.CenterScreen, .Content = New TextBlock With {.Text = "Please wait...", .Margin = New Thickness(40, 20, 40, 20)}}
    w.Show()
    w.Dispatcher.Invoke(Sub() w.Activate(), Threading.DispatcherPriority.Background) ' lets it paint first
    Try
      options.Action?.Invoke()
    Finally
      w.Close()
    End Try
  End Sub
End Class

' A file location edited as text, with a browse button.
Public Class LocationItem
  Inherits UserControl

  Public Shared ReadOnly LocationProperty As DependencyProperty = DependencyProperty.Register("Location", GetType(FileLocation), GetType(LocationItem),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, LocationItem)._Texto.Text = e.NewValue?.Localizator))

  Private ReadOnly _Texto As New TextBox

  Public Sub New()
    Dim examinar As New Button With {.Content = "...", .MinWidth = 24, .Margin = New Thickness(4, 0, 0, 0)}
    Content = Acoplar(examinar, Dock.Right, _Texto)
    AddHandler Loaded, Sub()
      _Texto.AcceptsTab = AcceptsTab
      _Texto.IsReadOnly = IsReadOnly
      examinar.IsEnabled = Not IsReadOnly
    End Sub
    AddHandler _Texto.LostFocus, Sub() Fijar()
    AddHandler examinar.Click, Sub()
      Dim f = Elegir(New Microsoft.Win32.OpenFileDialog, "")
      If f IsNot Nothing Then _Texto.Text = f.FullName : Fijar()
    End Sub
  End Sub

  Public Property Location As FileLocation
    Get
      Return GetValue(LocationProperty)
    End Get
    Set(value As FileLocation)
      SetValue(LocationProperty, value)
    End Set
  End Property

  Public Property AcceptsTab As Boolean
  Public Property IsReadOnly As Boolean
  Public Property IsRequired As Boolean

  Private Sub Fijar()
    Dim t = _Texto.Text.Trim()
    If t <> If(Location?.Localizator, "") Then Location = If(t = "", Nothing, New FileInfoLocation With {.Localizator = t})
  End Sub
End Class
End Namespace
