' Stand-in for the maker's WPF framework: the start (Start, SydadexApplication), the bases of the
' main window and of the backstage tabs, message boxes behind UserInteraction, and the converters
' that the program's XAML names.
Imports System.Globalization

Namespace Sydadex.Wpf
Public NotInheritable Class Start
  Public Shared Sub Main(Of T As {SydadexApplication, New})()
    Dim app As New T()
    app.GetType().GetMethod("InitializeComponent")?.Invoke(app, Nothing)
    app.Iniciar()
  End Sub
End Class

Public MustInherit Class SydadexApplication
  Inherits Application

  Public Shared Shadows ReadOnly Property Current As SydadexApplication
    Get
      Return TryCast(Application.Current, SydadexApplication)
    End Get
  End Property

  Friend ReadOnly Property UserProperties As IUserProperties(Of RecentFile)
  Public MustOverride Function NewMainWindow() As Window
  Public Overridable ReadOnly Property ThemePaletteName As String

  Protected Overridable Function ReadUserProperties() As IUserProperties(Of RecentFile)
    Return Nothing
  End Function

  Friend Sub Iniciar()
    StartupUri = Nothing ' the window comes from NewMainWindow
    Resources("EnumComboBoxConverter") = New EnumComboBoxConverter()
    Resources("TxtVisibilityConverterEqual") = New TxtVisibilityConverterEqual()
    Resources("ThemePaletteName") = ThemePaletteName ' no themes here: the name is only kept
    UserInteraction.UI = New MessageBoxUI()
    _UserProperties = ReadUserProperties()
    AddHandler [Exit], Sub() UserProperties?.Save()
    Run(NewMainWindow())
  End Sub
End Class

Public Class MainWindowBase
  Inherits Window
End Class

' A tab of the backstage.
Public Class PanelArchivo
  Inherits UserControl
End Class

Friend Class MessageBoxUI
  Implements IUserInteractionUI

  Public Sub Show(message As String, warning As Boolean) Implements IUserInteractionUI.Show
    MessageBox.Show(message, "", MessageBoxButton.OK, If(warning, MessageBoxImage.Warning, MessageBoxImage.Information))
  End Sub

  Public Function Ask(message As String) As QuestionResult Implements IUserInteractionUI.Ask
    Select Case MessageBox.Show(message, "", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
      Case MessageBoxResult.Yes : Return QuestionResult.Si
      Case MessageBoxResult.No : Return QuestionResult.No
      Case Else : Return QuestionResult.Cancelar
    End Select
  End Function

  Public Function AskValue(prompt As String, value As String) As String Implements IUserInteractionUI.AskValue
    Dim v = VentanaBase.PedirValores(prompt, {prompt}, {value})
    Return If(v Is Nothing, value, v(0)) ' cancelled: the value stays
  End Function
End Class

' An enum value gives the EnumItem list of its type (for ItemsSource) or its own item; back, an item gives its value.
Public Class EnumComboBoxConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.Convert
    If value Is Nothing OrElse Not value.GetType().IsEnum Then Return Nothing
    Dim tipo = GetType(EnumItem(Of )).MakeGenericType(value.GetType())
    If Not GetType(IEnumerable).IsAssignableFrom(targetType) Then Return Activator.CreateInstance(tipo, value, value.ToString())
    Return [Enum].GetValues(value.GetType()).Cast(Of Object).Select(Function(v) Activator.CreateInstance(tipo, v, v.ToString())).ToList()
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return If(value Is Nothing, Binding.DoNothing, value.Value)
  End Function
End Class

' Visible when the value equals the parameter.
Public Class TxtVisibilityConverterEqual
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.Convert
    Return If(Equals(value, parameter), Visibility.Visible, Visibility.Collapsed)
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return Binding.DoNothing
  End Function
End Class

' A list of texts as one text, separated by ";" (the job panel's recipients).
Public Class TextListConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.Convert
    Return If(value Is Nothing, "", String.Join(";", CType(value, IEnumerable(Of String))))
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, c As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return CStr(value).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) a.Trim()).ToArray()
  End Function
End Class
End Namespace
