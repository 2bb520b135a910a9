' Code-behind for the main window that holds the report designer and creates the window's view
' model, passing itself in so the view model can reach the designer. Once the designer has loaded,
' ribbon setup is queued at Loaded priority. That setup translates page headers and forwards page
' changes to the view model. Ribbon customization actions run the first time the preview page is
' selected. The file also handles the save-as tab and the label-format button.
Imports System.ComponentModel
Imports System.Windows
Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Wpf
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Diagram
Imports DevExpress.Xpf.Reports.UserDesigner
Imports DevExpress.Xpf.Reports.UserDesigner.XRDiagram
Imports DevExpress.Xpf.Ribbon

Namespace View
Partial Public Class MainWindow
  Inherits MainWindowBase

  Public ReadOnly Property ViewModel As MainWindowViewModel
    Get
      ' Cast from DataContext, so it is valid only while DataContext is still the view model set
      ' in the constructor.
      Return DataContext
    End Get
  End Property

  Public Sub New()
    InitializeComponent()
    DataContext = New MainWindowViewModel(Me)
  End Sub
  Private Sub ReportDesigner_Loaded(sender As Object, e As RoutedEventArgs)
    ' Queued on the dispatcher at Loaded priority instead of being run directly in the Loaded
    ' handler.
    Dispatcher.BeginInvoke(Sub() InitializeRibbon(), Threading.DispatcherPriority.Loaded)
  End Sub

  ''' <summary>
  ''' A ribbon page is a view of the active document, so a page change is a view change. A document
  ''' activated before its view model exists has nothing to load yet.
  ''' </summary>
  Private Sub InitializeRibbon()
    Dim ribbon = ReportDesigner.Ribbon
    AddHandler ribbon.SelectedPageChanged, AddressOf Ribbon_OnSelectedPageChanged
    For Each page In ribbon.Pages
      page.Header = DevExpressTranslation.TranslatePageHeader(page.Header)
    Next
    AddHandler ribbon.SelectedPageChanged, Sub()
                                             If ViewModel.SelectedReportViewModel IsNot Nothing Then ViewModel.ExecuteOnViewChangedCommand.Execute(Nothing)
                                           End Sub
  End Sub

  Private Sub Ribbon_OnSelectedPageChanged(sender As Object, e As RibbonPropertyChangedEventArgs)
    Dim rb = DirectCast(sender, RibbonControl)
    Dim rp = TryCast(e.NewValue, RibbonPage)
    ' Matched by page name rather than by header, because headers are translated. The handler
    ' removes itself after running the actions, so they run at most once per window.
    If rp?.Name = "DevExpress_Xpf_Reports_Ribbon_rpPreview" Then
      For Each action As IControllerAction In ReportDesigner.RibbonCustomizationActions
        action.Execute(Nothing)
      Next

      RemoveHandler rb.SelectedPageChanged, AddressOf Ribbon_OnSelectedPageChanged
    End If
  End Sub

  Public NotInheritable Class DevExpressTranslation

    ''' <summary>
    ''' Maps page headers to localized text. Headers not in the map, and Nothing, are returned
    ''' unchanged. For example, "Designer" becomes Literals.Design.
    ''' </summary>
    Private Shared ReadOnly _PageHeadersTranslations As Dictionary(Of String, String)

    Shared Sub New()

      _PageHeadersTranslations = New Dictionary(Of String, String)
      _PageHeadersTranslations.Add("Designer", Literals.Design)
    End Sub

    Private Sub New()
    End Sub

    Public Shared Function TranslatePageHeader(header As String) As String
      If header IsNot Nothing AndAlso _PageHeadersTranslations.ContainsKey(header) Then
        Return _PageHeadersTranslations.Item(header)
      Else
        Return header
      End If
    End Function
  End Class


  Private Sub RibbonBackstageSaveAsTab_BeforeSave(sender As Object, e As Sydadex.Wpf.Controls.SaveEventArgs)
    ' Pushes designer changes into the model before the save tab writes the file. A report view
    ' model must be selected.
    ViewModel.SelectedReportViewModel.UpdateModel()
  End Sub

  Private Sub BarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs)
    ' With every report closed there are no labels to format.
    If ReportDesigner.ActiveDocument Is Nothing Then Return
    Dim selectedFormat = PanelLabelFormatSelection.Show()
    If selectedFormat IsNot Nothing Then
      ' Only label items get the chosen format, and other selected items are skipped. The display
      ' format is converted to a format pattern for TextFormatString.
      For Each item As DiagramItem In ReportDesigner.ActiveDocument.Diagram.SelectedItems
        If TypeOf item Is XRLabelDiagramItem Then
          DirectCast(item, XRLabelDiagramItem).XRObject.TextFormatString = selectedFormat.DisplayFormat().DisplayFormatToFormatPattern()
        End If
      Next
    End If
  End Sub

End Class
End Namespace
