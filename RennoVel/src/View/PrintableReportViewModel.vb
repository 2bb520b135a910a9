' Keeps a PrintableReport in step with the DevExpress designer document that edits it. UpdateModel
' copies the designer's layout, page setup and the predicate editor's predicates into the model.
' UpdateDataSourceAndQueriesFromCatalog then rebuilds the report's data source from that model
' inside one designer change batch. Commands for properties, query editing, preview and PDF export
' drive these steps. Predicate edits ask for a preview refresh, which only happens while the
' document is in preview view.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Xaml
Imports System.Xml.Linq
Imports Sydadex.Common
Imports Sydadex.Common.Model
Imports Sydadex.Common.Sql
Imports Sydadex.Sql
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Paneles
Imports DevExpress.Diagram.Core
Imports DevExpress.Xpf.Diagram
Imports DevExpress.Xpf.Reports.UserDesigner
Imports DevExpress.Mvvm
Imports DevExpress.Utils
Imports DevExpress.XtraReports.UI
Imports DevExpress.DataAccess.ObjectBinding
Imports System.Drawing.Printing
Imports DevExpress.Drawing

Namespace View
Public Class PrintableReportViewModel
    Inherits NotifyPropertyChanged

    Private _PrintableReport As PrintableReport
    Private _DxDocument As ReportDesignerDocument

    Public ReadOnly Property PrintableReport As PrintableReport
        Get
            Return _PrintableReport
        End Get
    End Property

    Public ReadOnly Property DxDocument As ReportDesignerDocument
        Get
            Return _DxDocument
        End Get
    End Property

    Public ReadOnly Property DxReport As XtraReport
        Get
            Return DxDocument.Report
        End Get
    End Property

    Public ReadOnly Property PreviewReport As XtraReport
        Get
            Return DxDocument.PreviewReport
        End Get
    End Property

    ''' <summary>
    ''' A report without a dataset counts as loaded; otherwise the flag stored under "IsDataLoaded"
    ''' decides.
    ''' </summary>
    Public ReadOnly Property IsDataLoaded As Boolean
        Get
            Dim ds As DataSet = DataSet
            Return If(ds Is Nothing,
                   True,
                   CBool(ds.ExtendedProperties("IsDataLoaded")))
        End Get
    End Property

    ''' <summary>
    ''' Null-conditionals return Nothing when there is no report or no data source, which
    ''' IsDataLoaded treats as loaded.
    ''' </summary>
    Public ReadOnly Property DataSet As DataSet
        Get
            Return DxReport?.DataSource?.DataSource
        End Get
    End Property

    Public ReadOnly Property Catalog As ICommonCatalog
        Get
            Return PrintableReport.Catalog
        End Get
    End Property

    ''' <summary>
    ''' WithEvents lets OnMultiPredicateRequestUpdate handle the editor's RequestUpdate event.
    ''' </summary>
    Private WithEvents _MultiPredicate As New MultiPredicate
    Public ReadOnly Property MultiPredicate As MultiPredicate
        Get
            Return _MultiPredicate
        End Get
    End Property

    Public Property Header As String
        Get
            Return DxDocument.Title
        End Get
        Set(value As String)
            ' The value is compared with the document title and written through MakeChanges only
            ' on a difference, so equal values cause neither a designer change nor a notification.
            If Header <> value Then
                DxDocument.MakeChanges(Sub(changes) changes.SetProperty(Of XtraReport)(DxReport, Function(rep) rep.DisplayName, value))
                RaisePropertyChanged(NameOf(Header))
            End If
        End Set
    End Property

    Public Sub New(pr As PrintableReport, doc As ReportDesignerDocument)
        _PrintableReport = pr
        _DxDocument = doc
        Header = pr.FileName
        doc.ReportModel.ReportUnit = ReportUnit.TenthsOfAMillimeter
        MultiPredicate.Catalog = pr.Catalog
        ' Runs after the catalog is assigned, so the predicate editor has its catalog before the
        ' stored predicates are loaded.
        UpdateMultiPredicate()
    End Sub

    ''' <summary>
    ''' Copies designer state into the model; callers run it before rebuilding the data source and
    ''' before the close check.
    ''' </summary>
    Friend Sub UpdateModel()
        PrintableReport.LinkedQueries.Predicates = MultiPredicate.Predicates
        PrintableReport.Layout = DxReport.ToXDocument
        UpdatePageConfigurationFromDxReport()
    End Sub

    Private Sub UpdatePageConfigurationFromDxReport()
        ' The page configuration is created on demand so the assignments below never hit Nothing;
        ' CInt rounds any fractional margin to the nearest integer, with halves going to even
        ' (12.5 becomes 12, 13.5 becomes 14).
        If PrintableReport.PageConfiguration Is Nothing Then PrintableReport.PageConfiguration = New PageConfiguration()
        PrintableReport.PageConfiguration.PaperKind = DxReport.PaperKind.ToString()
        PrintableReport.PageConfiguration.IsLandscape = DxReport.Landscape
        PrintableReport.PageConfiguration.MarginLeft = CInt(DxReport.Margins.Left)
        PrintableReport.PageConfiguration.MarginRight = CInt(DxReport.Margins.Right)
        PrintableReport.PageConfiguration.MarginTop = CInt(DxReport.Margins.Top)
        PrintableReport.PageConfiguration.MarginBottom = CInt(DxReport.Margins.Bottom)

    End Sub

    Public ReadOnly Property ShowPropertiesCommand As New Comando(AddressOf ShowProperties)
    ''' <summary>
    ''' Editing queries needs a catalog; ShowProperties raises CanExecuteChanged because the panel
    ''' can replace it.
    ''' </summary>
    Public ReadOnly Property EditQueryCommand As New Comando(AddressOf EditQuery, Function() Catalog IsNot Nothing)
    Public ReadOnly Property UpdatePreviewCommand As New Comando(AddressOf UpdatePreviewAskingParameters)
    Public ReadOnly Property ExportCommand As New Comando(AddressOf Export)


    Private Sub ShowProperties()
        ' Syncs first so the panel shows the designer's current paper and margins.
        UpdatePageConfigurationFromDxReport()
        ' Keeps the old catalog reference so a replacement can be detected after the panel closes.
        Dim cat = Catalog
        If PanelReportProperties.Show(Me) Then
            Sydadex.Common.RecentCatalog.UpdateRecentCatalog(PrintableReport.CatalogLocation, PrintableReport.Catalog.Guid)
            EditQueryCommand.RaiseCanExecuteChanged()
            ' A reference comparison: the predicate editor is rebound and the data source rebuilt
            ' only when a different catalog object was chosen.
            If cat IsNot Catalog Then
                MultiPredicate.Catalog = Catalog
                UpdateDataSourceAndQueriesFromCatalog()
            End If
            ' Margins go straight to the layout properties, while paper kind and orientation go
            ' through the change service.
            DxDocument.ReportModel.LayoutProperties.PageMarginF = PrintableReport.PageConfiguration.GetMargins()
            DxDocument.MakeChanges(Sub(changes As IXRChangeService)
                                       changes.SetProperty(Of XtraReport)(DxReport, Function(rep) rep.PaperKind, PrintableReport.PageConfiguration.GetPaperKind())
                                       changes.SetProperty(Of XtraReport)(DxReport, Function(rep) rep.Landscape, (PrintableReport.PageConfiguration.IsLandscape))
                                   End Sub)
        End If
    End Sub

    ''' <summary>
    ''' With the data in PrintableReport update the report
    ''' </summary>
    Friend Sub UpdateDataSourceAndQueriesFromCatalog()
        ' Syncs the model first so CreateDataSource sees the current layout and predicates.
        UpdateModel()
        DxDocument.MakeChanges(Sub(changes)
                                   ' The argument is True only in preview view, so design view
                                   ' builds the source with loadData False.
                                   Dim ds = PrintableReport.CreateDataSource(DxDocument.ViewKind = ReportDesignerDocumentViewKind.Preview)
                                   If ds IsNot Nothing Then
                                       ' When exactly one component is stored, it is removed so
                                       ' the new data source replaces the old one rather than
                                       ' adding a second.
                                       If DxReport.ComponentStorage.Count = 1 Then changes.RemoveItem(DxReport.ComponentStorage.Single)
                                       changes.AddItem(ds)
                                       changes.SetProperty(Of XtraReport)(DxReport, Function(rep) rep.DataSource, ds)
                                       ' Routes the property writes made by
                                       ' SetDataMembersFromLayout into this same change batch.
                                       Dim setValueService = New PrintableReportSetValuesChangesNotifierService(changes)
                                       DxReport.SetDataMembersFromLayout(PrintableReport, setValueService)
                                   End If
                               End Sub)
        ' Clears the undo history so the user cannot undo back into the replaced data source.
        DxDocument.Diagram.UndoManager.Clear()
    End Sub

    Private Sub EditQuery()
        ' Predicates are reloaded and the data source rebuilt only when the query edit was
        ' accepted.
        If PrintableReport.EditQuery Then
            UpdateMultiPredicate()
            UpdateDataSourceAndQueriesFromCatalog()
        End If
    End Sub

    Private Sub UpdateMultiPredicate()
        MultiPredicate.Predicados.ReplacePredicates(PrintableReport.LinkedQueries?.Predicates?.Cast(Of PredicateBase))
    End Sub

    Private Sub UpdatePreviewAskingParameters()
        If DxDocument.ViewKind = ReportDesignerDocumentViewKind.Preview Then
            ' The parameter panel is offered only when the report uses parameters; the preview
            ' then refreshes either way.
            If PrintableReport.UsedParameters().Count <> 0 Then PanelConfigurarParametros.ShowIfNeeded(PrintableReport, PrintableReport.UsedParameters(), Catalog)
            UpdatePreview()
        End If
    End Sub

    Private Sub UpdatePreview()
        If DxDocument.ViewKind = ReportDesignerDocumentViewKind.Preview Then
            UpdateDataSourceAndQueriesFromCatalog()
            ' The preview report takes the designer report's freshly built data source, and
            ' CreateDocument(True) rebuilds its pages in the background.
            DxDocument.PreviewReport.Cast(Of XtraReport).DataSource = DxReport.DataSource
            DxDocument.PreviewReport.CreateDocument(True)
        End If
    End Sub
    Private Sub Export()
        Dim dir = SydadexDirectories.TempDirectory
        ' By default the file name is the header followed by a timestamp in parentheses, saved in
        ' the temp directory.
        Dim filename = $"{Header} ({Date.Now.IsoDateForFilename()})"
        Dim options = PrintableReport.GeneratePDFExportOptions()
        ' Without export options, or with ExportInTempFolder set, the file goes to the temp
        ' directory with no dialog.
        If PrintableReport.ExportOptions IsNot Nothing AndAlso Not PrintableReport.ExportOptions.ExportInTempFolder Then
            Dim dialogOptions As New SaveFileDialogOptions With {
                .Extensions = {Sydadex.Common.FileExtensions.Pdf},
                .DefaultFileName = New String() {PrintableReport.ExportOptions?.DocumentName, Header}.FirstNotNull,
                .InitialDirectory = New DirectoryInfo() {PrintableReport.ExportOptions.ExportDirectory, dir}.FirstNotNull
            }
            Dim f = SaveFileDialog.SelectFile(dialogOptions)
            ' Cancelling the dialog ends the export with no file written.
            If f Is Nothing Then Exit Sub
            dir = f.Directory
            filename = f.NameWithoutExtension
        End If
        dir.CreateIfNotExists()
        Dim file = dir.Combine(filename, Sydadex.Common.FileExtensions.Pdf)
        ' Exports the preview report, so the PDF holds whatever the preview last generated.
        PreviewReport.ExportToPdf(file.FullName, options)
        file.Start()
    End Sub

    ''' <summary>
    ''' A predicate change refreshes only while the document is in preview view, because
    ''' UpdatePreview checks the view kind.
    ''' </summary>
    Private Sub OnMultiPredicateRequestUpdate() Handles _MultiPredicate.RequestUpdate
        UpdatePreview()
    End Sub

    Public Function CanClose()
        ' Syncs the model first so the close permission check sees the latest designer edits.
        UpdateModel()
        Return PrintableReport.PermisoParaCerrar
    End Function
End Class

End Namespace

''' <summary>
''' Adapts IXRChangeService to IPrintableReportSetValueService, so values set by layout code are
''' recorded as designer changes in the current batch.
''' </summary>
Public Class PrintableReportSetValuesChangesNotifierService
    Implements IPrintableReportSetValueService
    Private ReadOnly _ChangeService As DevExpress.Xpf.Reports.UserDesigner.IXRChangeService

    Public Sub New(changes As DevExpress.Xpf.Reports.UserDesigner.IXRChangeService)
        _ChangeService = changes
    End Sub

    Public Sub SetValue(Of T As {Class, System.ComponentModel.IComponent})(component As T, exp As System.Linq.Expressions.Expression(Of Func(Of T, Object)), value As Object) Implements IPrintableReportSetValueService.SetValue
        _ChangeService.SetProperty(component, exp, value)
    End Sub
End Class
