' Stand-in for the maker's WPF framework: display formats, the pattern a label takes from one, and
' ControlSeleccionFormato, which lists them by group and sets Formato to the one chosen.
Namespace Sydadex.Wpf
Public Interface IFormat
  ' The .NET format string.
  Function DisplayFormat() As String
End Interface

Public Enum BasicFormatTypes
  PrimaryKey
End Enum

Public Class BasicFormat
  Implements IFormat

  Public Property FormatType As BasicFormatTypes

  Public Function DisplayFormat() As String Implements IFormat.DisplayFormat
    ' A key shows its digits only, without separators.
    Return "0"
  End Function

  Public Overrides Function ToString() As String
    Return FormatType.ToString()
  End Function
End Class

' The groups of image and duration formats; their formats are not listed here.
Public Class ImageFormat
End Class

Public Class DurationFormat
End Class

Public Module FormatExtensions
  ' "N2" gives "{0:N2}", "" gives "{0}".
  <Extension>
  Public Function DisplayFormatToFormatPattern(displayFormat As String) As String
    Return If(String.IsNullOrEmpty(displayFormat), "{0}", "{0:" & displayFormat & "}")
  End Function
End Module
End Namespace

Namespace Sydadex.Wpf.Controls
Public Class FormatItem
  Public Sub New(format As IFormat)
    Me.Format = format
  End Sub

  Public ReadOnly Property Format As IFormat

  Public Overrides Function ToString() As String
    Return Format?.ToString()
  End Function
End Class

' The formats of one type.
Public Class FormatGroupViewModel
  Public Property FormatType As Type
  Public Property Formatos As IEnumerable(Of FormatItem)
  Public Property Visible As Boolean = True
End Class

Public Class FormatSelectorViewModel
  Public ReadOnly Property Groups As New List(Of FormatGroupViewModel) From {
    New FormatGroupViewModel With {.FormatType = GetType(BasicFormat), .Formatos = [Enum].GetValues(GetType(BasicFormatTypes)).Cast(Of BasicFormatTypes).
      Select(Function(t) New FormatItem(New BasicFormat With {.FormatType = t})).ToList()},
    New FormatGroupViewModel With {.FormatType = GetType(ImageFormat)},
    New FormatGroupViewModel With {.FormatType = GetType(DurationFormat)}}

  Public Function GetGroupViewModel(type As Type) As FormatGroupViewModel
    Return Groups.FirstOrDefault(Function(g) g.FormatType Is type)
  End Function

  Public Sub ChangeFormatGroupVisibility(type As Type, visible As Boolean)
    GetGroupViewModel(type).Visible = visible
  End Sub
End Class

' Lists the formats of the visible groups, as they are when it loads.
Public Class ControlSeleccionFormato
  Inherits UserControl

  Public Shared ReadOnly FormatoProperty As DependencyProperty = DependencyProperty.Register("Formato", GetType(IFormat), GetType(ControlSeleccionFormato),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

  Public Sub New()
    Dim lista As New ListBox
    Content = lista
    AddHandler Loaded, Sub()
      lista.ItemsSource = ViewModel.Groups.Where(Function(g) g.Visible).SelectMany(Function(g) g.Formatos.EmptyIfNull()).Where(Function(f) f IsNot Nothing).ToList()
      If lista.Items.Count = 1 Then lista.SelectedIndex = 0 ' a single choice is taken
    End Sub
    AddHandler lista.SelectionChanged, Sub() Formato = lista.SelectedItem?.Format
  End Sub

  Public ReadOnly Property ViewModel As New FormatSelectorViewModel
  ' Formats a report label shows by itself: all of these are.
  Public Property SoloFormatosNativos As Boolean

  Public Property Formato As IFormat
    Get
      Return GetValue(FormatoProperty)
    End Get
    Set(value As IFormat)
      SetValue(FormatoProperty, value)
    End Set
  End Property
End Class
End Namespace
