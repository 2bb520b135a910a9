' Edits a report's catalog, parameters, page setup and export options in a dialog, then writes
' them back to the report when the changes are saved. Page configuration and export options are
' cloned, and parameters are copied into a new collection, so the report itself is untouched until
' GuardarCambios succeeds. The catalog wizard can replace the catalog location and catalog while
' the dialog is open. Saving requires a catalog location and stores empty export options as
' Nothing.
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Paneles
Imports Sydadex.Wpf.Reports
Imports DevExpress.XtraReports.UI

Namespace View
Partial Public Class PanelReportProperties
    Inherits PanelBase

    Public Property SelectedView As PanelReportPropertiesViews = PanelReportPropertiesViews.General
    Public Property CatalogLocation As FileLocation
    Public ReadOnly Property CatalogPath As String
        Get
            ' Nothing when no catalog location is set.
            Return CatalogLocation?.Localizator
        End Get
    End Property
    Public Property Catalog As ICommonCatalog
    Public Property Parameters As ObservableCollection(Of Parameter)
    Public Property PageConfiguration As PageConfiguration
    Public ReadOnly Property ExportOptions As ReportExportOptions
    Public Property ExportInTempFolder As Boolean
        Get
            Return ExportOptions.ExportInTempFolder
        End Get
        Set(value As Boolean)
            ExportOptions.ExportInTempFolder = value
        End Set
    End Property
    Public Property PaperKind As PaperKind
        Get
            ' With no page configuration, Nothing converts to the default PaperKind value.
            Return PageConfiguration?.GetPaperKind
        End Get
        Set(value As PaperKind)
            ' The paper kind is stored by its enum name, not its number.
            PageConfiguration.PaperKind = value.ToString
        End Set
    End Property
    Public ReadOnly Property PaperSize As System.Windows.Size
        Get
            ' A throwaway report is set to the chosen paper kind only to read the page width and
            ' height, and it is disposed straight after.
            Using report As New XtraReport
                report.InitializeProperties
                report.PaperKind = PaperKind
                Return New System.Windows.Size(report.PageWidth, report.PageHeight)
            End Using
        End Get
    End Property
    Public ReadOnly Property ReportName As String
    Public ReadOnly Property PrintableReport As PrintableReport
    Private Sub New(prvm As PrintableReportViewModel)
        MyBase.New(Sydadex.Common.Language.Literals.ReportProperties)
        Me._PrintableReport = prvm.PrintableReport
        Me._ReportName = prvm.Header
        ' A separate collection lets parameters be added or removed without changing the report
        ' until saving.
        Parameters = New ObservableCollection(Of Parameter)(PrintableReport.Parameters)
        CatalogLocation = prvm.PrintableReport.CatalogLocation
        Catalog = prvm.Catalog
        ' A report without page settings gets a fresh default; otherwise a clone is edited so
        ' cancelling has no effect.
        If prvm.PrintableReport?.PageConfiguration Is Nothing Then
            PageConfiguration = New PageConfiguration
        Else
            PageConfiguration = CType(prvm.PrintableReport.PageConfiguration.SydadexClone, PageConfiguration)
        End If
        If prvm.PrintableReport?.ExportOptions Is Nothing Then
            _ExportOptions = New ReportExportOptions
        Else
            _ExportOptions = CType(prvm.PrintableReport.ExportOptions.SydadexClone, ReportExportOptions)
        End If
        Me.InitializeComponent()
        Me.StartSize = New System.Windows.Size(500, 440)
        Me.IsHeightSizable = False
        Me.AcceptIconVisible = False
        Me.DataContext = New Clon(Me)
    End Sub
    Public Property CatalogWizardCommand As New Comando(Sub() CatalogWizard())

    Private Sub CatalogWizard()
        Dim panel As New PanelSeleccionCatalogo(CatalogLocation, Catalog?.Guid)
        ' A cancelled wizard leaves both the location and the catalog as they were.
        If Not VentanaBase.MostrarVentana(panel) Then Return
        CatalogLocation = panel.SelectedCatalogLocation
        Catalog = panel.Catalog
    End Sub
    Public Overrides Function GuardarCambios() As Boolean
        ' An empty catalog location blocks the save and keeps the dialog open.
        If CatalogLocation.IsNullOrEmpty Then
            UserInteraction.Box(Sydadex.Common.Language.Literals.TheCatalogPathCannotBeLeftBlank)
            Return False
        End If
        ' Empty export options are saved as Nothing, so the report carries no options object when
        ' nothing was set.
        If ExportOptions.IsEmpty Then
            PrintableReport.ExportOptions = Nothing
        Else
            PrintableReport.ExportOptions = ExportOptions
        End If
        PrintableReport.PageConfiguration = PageConfiguration
        ' The catalog and its location are set together in one call.
        PrintableReport.SetCatalog(Catalog, CatalogLocation)
        PrintableReport.Parameters = Parameters
        Return True
    End Function

    Public Shared Function Show(prvm As PrintableReportViewModel) As Boolean
        Return VentanaBase.MostrarVentana(New PanelReportProperties(prvm))
    End Function
End Class
End Namespace
