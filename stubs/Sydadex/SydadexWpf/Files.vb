' Stand-in for the maker's WPF framework: the file dialogs, the backstage Save As tab, the images of
' Sydadex.Resources (Recursos) and ToolBarExtendida.
Namespace Sydadex.Wpf
Public Class OpenFileDialogOptions
  Public Property Extensions As FileExtensions()
End Class

Public Class SaveFileDialogOptions
  Public Property Extensions As FileExtensions()
  Public Property DefaultFileName As String
  Public Property InitialDirectory As DirectoryInfo
End Class

' The file chosen; Nothing when cancelled.
Public NotInheritable Class OpenFileDialog
  Public Shared Function SelectFile(options As OpenFileDialogOptions) As FileInfo
    Return Elegir(New Microsoft.Win32.OpenFileDialog, Filtro(options.Extensions))
  End Function
End Class

' The file chosen; Nothing when cancelled.
Public NotInheritable Class SaveFileDialog
  Public Shared Function SelectFile(extension As FileExtensions) As FileInfo
    Return SelectFile(New SaveFileDialogOptions With {.Extensions = {extension}})
  End Function

  Public Shared Function SelectFile(options As SaveFileDialogOptions) As FileInfo
    Dim d As New Microsoft.Win32.SaveFileDialog With {.DefaultExt = options.Extensions?.FirstOrDefault().GetExtension()}
    Return Elegir(d, Filtro(options.Extensions), options.DefaultFileName, options.InitialDirectory)
  End Function
End Class

Friend Module Dialogos
  Friend Function Filtro(extensions As IEnumerable(Of FileExtensions)) As String
    Return String.Join("|", extensions.EmptyIfNull().Select(Function(e) $"{e} (*{e.GetExtension()})|*{e.GetExtension()}"))
  End Function

  Friend Function Elegir(d As Microsoft.Win32.FileDialog, filtro As String, Optional nombre As String = Nothing, Optional carpeta As DirectoryInfo = Nothing) As FileInfo
    d.Filter = filtro
    d.FileName = nombre
    d.InitialDirectory = carpeta?.FullName
    Return If(d.ShowDialog().GetValueOrDefault(), New FileInfo(d.FileName), Nothing)
  End Function
End Module

Public NotInheritable Class Recursos
  ' An image of Sydadex.Resources, by its path there.
  Public Shared Function BitmapImage(path As String) As ImageSource
    Return New Imaging.BitmapImage(New Uri("pack://application:,,,/Sydadex.Resources;component" & path))
  End Function
End Class
End Namespace

Namespace Sydadex.Wpf.Controles
' Its buttons' images are IconSize wide and high.
Public Class ToolBarExtendida
  Inherits ToolBar

  Public Sub New()
    AddHandler Loaded, Sub()
      For Each c In Items.OfType(Of ContentControl).Where(Function(x) TypeOf x.Content Is Image)
        c.Content.Width = IconSize
        c.Content.Height = IconSize
      Next
    End Sub
  End Sub

  Public Property IconSize As Double = 16
End Class
End Namespace

Namespace Sydadex.Wpf.Controls
Public Class SaveEventArgs
  Inherits EventArgs
End Class

' Saves the report it is bound to at a file the user picks, after BeforeSave; the file goes on top of the recent files.
Public Class RibbonBackstageSaveAsTab
  Inherits UserControl

  Public Shared ReadOnly PrintableReportProperty As DependencyProperty = DependencyProperty.Register("PrintableReport", GetType(PrintableReport), GetType(RibbonBackstageSaveAsTab),
    New PropertyMetadata(Nothing, Sub(d, e) CType(d, RibbonBackstageSaveAsTab).Mostrar()))

  Public Event BeforeSave As EventHandler(Of SaveEventArgs)
  Private ReadOnly _Ruta As New TextBlock With {.Margin = New Thickness(8)}
  Private ReadOnly _Boton As New Button With {.Content = "Save as...", .Margin = New Thickness(8), .Padding = New Thickness(12, 4, 12, 4), .HorizontalAlignment = HorizontalAlignment.Left}

  Public Sub New()
    Dim sp As New StackPanel
    sp.Children.Add(_Ruta)
    sp.Children.Add(_Boton)
    Content = sp
    AddHandler _Boton.Click, Sub() SaveAs()
    Mostrar()
  End Sub

  Public Property PrintableReport As PrintableReport
    Get
      Return GetValue(PrintableReportProperty)
    End Get
    Set(value As PrintableReport)
      SetValue(PrintableReportProperty, value)
    End Set
  End Property

  Private Sub Mostrar()
    _Ruta.Text = PrintableReport?.ActualLocation?.Localizator
    _Boton.IsEnabled = PrintableReport IsNot Nothing
  End Sub

  Public Sub SaveAs()
    Dim report = PrintableReport
    If report Is Nothing Then Return
    Dim f = SaveFileDialog.SelectFile(New SaveFileDialogOptions With {.Extensions = {FileExtensions.Informe}, .DefaultFileName = report.FileName,
      .InitialDirectory = TryCast(report.ActualLocation, FileInfoLocation)?.File.Directory})
    If f Is Nothing Then Return
    RaiseEvent BeforeSave(Me, New SaveEventArgs)
    report.SaveAs(f.ToFileLocation())
    SydadexApplication.Current?.UserProperties?.FindRecentFile(report.ActualLocation, True)
    Mostrar()
  End Sub
End Class
End Namespace
