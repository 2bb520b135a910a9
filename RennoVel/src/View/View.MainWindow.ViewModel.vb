' Keeps the main window's report designer in step with a list of PrintableReportViewModel objects,
' one per report created or opened here, and with the backstage file menu. The constructor
' subscribes to the designer's active-document, closing and closed events. Those handlers update
' the list and re-announce the selected-document properties, which are all derived from the
' designer's ActiveDocument. The commands create, open, save and generate jobs from reports, each
' going through the designer and then closing the backstage. Backstage tabs are tracked by index,
' mapped to FileMenuOptions through BackstageIndex attributes.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Common.Model
Imports RennoVel.Models
Imports Sydadex.Sql
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Controls
Imports Sydadex.Wpf.Paneles
Imports Sydadex.Wpf.Reports
Imports DevExpress.Xpf.Reports.UserDesigner
Imports DevExpress.XtraReports.UI
Imports Microsoft.VisualBasic

Namespace View
Public Class MainWindowViewModel
  Inherits NotifyPropertyChanged

  ''' <summary>
  ''' Ties each FileMenuOptions value to its tab position in the backstage view, and GetIndex reads
  ''' that position back for a menu value.
  ''' </summary>
  Private Class BackstageIndexAttribute
    Inherits Attribute

    Public ReadOnly Index As Integer

    Public Sub New(index As Integer)
      Me.Index = index
    End Sub
    Public Shared Function GetIndex(menu As FileMenuOptions)
      Return menu.GetEnumAttribute(Of BackstageIndexAttribute)().Index
    End Function
  End Class

  Public Property CatalogPath As String
  Public Property Catalog As ICommonCatalog

  Private Property SelectedFileMenu As FileMenuOptions
    Get
      ' Scans every enum value for one whose attribute index matches. An index with no match gives
      ' the enum default, New.
      Return GetType(FileMenuOptions).GetEnumValues().Cast(Of FileMenuOptions)().Where(Function(menu As FileMenuOptions) BackstageIndexAttribute.GetIndex(menu) = SelectedFileMenuIndex).FirstOrDefault
    End Get
    Set(value As FileMenuOptions)
      ' Goes through SelectedFileMenuIndex, so the change notification is raised for any bound
      ' backstage.
      SelectedFileMenuIndex = BackstageIndexAttribute.GetIndex(value)
    End Set
  End Property
  Public Property SelectedFileMenuIndex As Integer
    Get
      Return _SelectedFileMenuIndex
    End Get
    Set(value As Integer)
      _SelectedFileMenuIndex = value
      RaisePropertyChanged("SelectedFileMenuIndex")
    End Set
  End Property

  Private _SelectedFileMenuIndex As Integer
  Public Property IsBackStageViewOpen As Boolean
    Get
      Return _IsBackStageViewOpen
    End Get
    Set(value As Boolean)
      _IsBackStageViewOpen = value
      RaisePropertyChanged("IsBackStageViewOpen")
    End Set
  End Property

  ''' <summary>
  ''' Starts True. Creating, opening and saving a report set it False once the report is in the
  ''' designer.
  ''' </summary>
  Private _IsBackStageViewOpen As Boolean = True
  ''' <summary>
  ''' Holds a view model only for documents this class created or opened. Designer documents are
  ''' matched to these view models by reference, on DxDocument or DxReport.
  ''' </summary>
  Private ReadOnly ReportsViewModels As New List(Of PrintableReportViewModel)
  Private ReadOnly _mainWindow As MainWindow
  Public Sub New(ByVal mainWindow As MainWindow)
    _mainWindow = mainWindow
    AddHandler mainWindow.ReportDesigner.ActiveDocumentChanged, AddressOf OnReportDesignerActiveDocumentChanged
    AddHandler DirectCast(mainWindow.ReportDesigner, ReportDesignerBase).DocumentClosing, AddressOf OnReportDesignerDocumentClosing
    AddHandler DirectCast(mainWindow.ReportDesigner, ReportDesignerBase).DocumentClosed, AddressOf OnReportDesignerDocumentClosed
  End Sub

  Public ReadOnly Property IsInPreviewView As Boolean
    Get
      Return SelectedDocument IsNot Nothing AndAlso SelectedDocument.ViewKind = ReportDesignerDocumentViewKind.Preview
    End Get
  End Property

  ''' <summary>
  ''' All three selected-document properties are derived from ActiveDocument, so each is
  ''' re-announced here. Both commands are enabled only while a view model is selected, so their
  ''' can-execute state is refreshed as well.
  ''' </summary>
  Private Sub OnReportDesignerActiveDocumentChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
    RaisePropertyChanged("SelectedDocument")
    RaisePropertyChanged("SelectedDxReport")
    RaisePropertyChanged("SelectedReportViewModel")

    GenerateJobCommand.RaiseCanExecuteChanged()
    SaveCommand.RaiseCanExecuteChanged()
  End Sub

  Public Property SelectedReportViewModel As PrintableReportViewModel
    Get
      Return FindDocumentViewModel(SelectedDocument)
    End Get
    Set(value As PrintableReportViewModel)
      SelectedDocument = value?.DxDocument
    End Set
  End Property

  Private Function FindDocumentViewModel(document As ReportDesignerDocument) As Object
    ' Matches on the report reference. A designer document that was not created through this class
    ' has no view model and yields Nothing.
    Return ReportsViewModels.FirstOrDefault(Function(vm As PrintableReportViewModel) vm.DxReport Is document?.Report)
  End Function

  Private Sub OnReportDesignerDocumentClosing(ByVal sender As Object, ByVal e As ReportDesignerDocumentClosingEventArgs)
    ' The designer's own unsaved-changes prompt is turned off, so only the view model's CanClose
    ' can cancel the close. Documents without a view model close freely.
    e.ShowConfirmationMessageIfDocumentContainsUnsavedChanges = False
    Dim vm As PrintableReportViewModel = ReportsViewModels.FirstOrDefault(Function(vm1 As PrintableReportViewModel) vm1.DxDocument Is e.Document)
    e.Cancel = vm IsNot Nothing AndAlso Not vm.CanClose
  End Sub

  Private Sub OnReportDesignerDocumentClosed(ByVal sender As Object, ByVal e As ReportDesignerDocumentEventArgs)
    Dim vm As PrintableReportViewModel = ReportsViewModels.FirstOrDefault(Function(vm1 As PrintableReportViewModel) vm1.DxReport Is e.Document.Report)
    ' Removing Nothing leaves the list unchanged when the document had no view model. Once no
    ' tracked report remains, the backstage is switched to the Open tab.
    ReportsViewModels.Remove(vm)
    If ReportsViewModels.Count = 0 Then
      SelectedFileMenu = FileMenuOptions.Open
    End If
  End Sub

  Public ReadOnly Property SelectedDxReport As XtraReport
    Get
      Return SelectedDocument?.Report
    End Get
  End Property

  Public Property SelectedDocument As ReportDesignerDocument
    Get
      Return ReportDesigner?.ActiveDocument
    End Get
    Private Set(value As ReportDesignerDocument)
      ' The value must not be Nothing, so assigning Nothing to SelectedReportViewModel fails here.
      ReportDesigner.OpenDocument(value.Report)
    End Set
  End Property

  ''' <summary>
  ''' Enabled only while the active document has a view model. The active-document handler refreshes
  ''' this state.
  ''' </summary>
  Public ReadOnly Property SaveCommand As Comando = New Comando(Sub() Save(SelectedReportViewModel), Function() SelectedReportViewModel IsNot Nothing)

  Public ReadOnly Property NewReportCommand As Comando = New Comando(Sub() NewReport())

  ''' <summary>
  ''' The parameter is the recent file. A Nothing parameter makes OpenReport ask for a file instead.
  ''' </summary>
  Public ReadOnly Property OpenReportCommand As Comando = New Comando(Sub(reciente) OpenReport(reciente))

  Public ReadOnly Property GenerateJobCommand As Comando = New Comando(Sub() GenerateJob(), Function() SelectedReportViewModel IsNot Nothing)

  Friend ReadOnly ExecuteOnViewChangedCommand As Comando = New Comando(Sub() OnViewChanged())

  Private Sub OnViewChanged()
    ' Runs when the ribbon page changes, and the window checks beforehand that a view model is
    ' selected. Data is pulled from the catalog only until it has been loaded. IsInPreviewView is
    ' re-announced because the new page may enter or leave preview.
    If Not SelectedReportViewModel.IsDataLoaded Then
      SelectedReportViewModel.UpdateDataSourceAndQueriesFromCatalog()
    End If
    RaisePropertyChanged("IsInPreviewView")
  End Sub

  Private Sub GenerateJob()
    Dim report = SelectedReportViewModel.PrintableReport
    PanelGeneratePrintableReportAction.Show(report)
  End Sub

  Friend Sub Save(rvm As PrintableReportViewModel)
    ' A report with no location has never been saved. For such a report, Save only opens the
    ' backstage on the Save As tab and leaves the writing to that tab. Otherwise the view model
    ' first pushes designer changes into the model, and then the file is written and the recent
    ' files are updated.
    If rvm.PrintableReport.ActualLocation Is Nothing Then
      SelectedFileMenu = FileMenuOptions.SaveAs
      IsBackStageViewOpen = True
    Else
      rvm.UpdateModel()
      rvm.PrintableReport.SaveAndUpdateRecentFiles(ReportingUserProperties.Current)
      IsBackStageViewOpen = False
    End If
  End Sub

  Private ReadOnly Property ReportDesigner As ReportDesigner
    Get
      Return _mainWindow?.ReportDesigner
    End Get
  End Property

  Private Sub NewReport()
    Dim dlg As New PanelSeleccionCatalogo()
    ' The method stops quietly if the catalog dialog is dismissed or the query editor returns
    ' False. On success, the new document gets its own view model, the catalog is added to the
    ' recent catalogs, and the designer view is shown.
    If VentanaBase.MostrarVentana(dlg) Then
      Dim report As New PrintableReport()
      report.SetCatalog(dlg.Catalog, dlg.SelectedCatalogLocation)
      If report.EditQuery Then
        Dim dxReport As XtraReport = report.CreateNewXtraReport
        Dim doc = ReportDesigner.NewDocument(dxReport)
        Dim vm As New PrintableReportViewModel(report, doc)
        ReportsViewModels.Add(vm)
        RecentCatalog.UpdateRecentCatalog(report.CatalogLocation, report.Catalog.Guid)
        doc.ViewKind = ReportDesignerDocumentViewKind.Designer
        IsBackStageViewOpen = False
      End If
    End If
  End Sub

  Private Sub OpenReport(recent As ReportingRecentFile)
    Dim location As FileLocation = recent?.Location
    ' location is Nothing both when no recent file is given and when the given one has no
    ' location. Only the first case opens a file dialog. Cancelling that dialog also leaves
    ' location Nothing, which ends the method.
    If recent Is Nothing Then
      location = OpenFileDialog.SelectFile(New OpenFileDialogOptions() With {.Extensions = {FileExtensions.Informe}})?.ToFileLocation()
    End If
    If location IsNot Nothing Then
      ' A report already open at the same location is reselected rather than opened a second time.
      ' In either case the recent-files entry for the location is looked up and the backstage
      ' closes.
      Dim reportViewModel As PrintableReportViewModel = ReportsViewModels.FirstOrDefault(Function(vm) location.IsSameLocation(vm.PrintableReport?.ActualLocation))
      If reportViewModel IsNot Nothing Then
        SelectedReportViewModel = reportViewModel
      Else
        OpenNewReport(location)
      End If
      ReportingUserProperties.Current.RecentFiles.FindRecentFile(location, True)
      IsBackStageViewOpen = False
    End If
  End Sub


  Private Sub OpenNewReport(location As FileLocation)

    Dim openedReport As PrintableReport
    Dim dxReport As XtraReport
    ' The two variables are assigned only inside this action, which runs under the wait dialog.
    ' The lines after the dialog rely on the action having run to completion.
    Dim showProgress As Action = Sub()
                                   openedReport = PrintableReport.Open(location)
                                   dxReport = openedReport.CreateXtraReport(True, True)
                                 End Sub

    VentanaEspera.MostrarDialogo(New WaitWindowOptions With {.Header = Literals.GeneratingReportElipsis,
        .Action = showProgress, .ThrowExecutionExceptions = True})
    Dim doc As ReportDesignerDocument = ReportDesigner.OpenDocument(dxReport)

    ReportsViewModels.Add(New PrintableReportViewModel(openedReport, doc))
    ' Opened reports start in preview, while new reports start in the designer.
    doc.ViewKind = ReportDesignerDocumentViewKind.Preview
  End Sub

  ''' <summary>
  ''' Each value's BackstageIndex equals its numeric value. Tab lookups go through the attribute, so
  ''' a change of tab order needs only the attribute changed.
  ''' </summary>
  Private Enum FileMenuOptions As Integer
    <BackstageIndex(0)>
    [New] = 0
    <BackstageIndex(1)>
    Open = 1
    <BackstageIndex(2)>
    SaveAs = 2
    <BackstageIndex(3)>
    Synchronize = 3
    <BackstageIndex(4)>
    Information = 4
  End Enum

End Class
End Namespace
