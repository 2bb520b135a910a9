' Applies a PrintableReport's page setup to a DevExpress XtraReport: orientation, paper kind and
' margins. When a dataset is created, it also records whether data was loaded and, for reports
' with linked queries, requests the parameters the report uses.
Imports System.Data
Imports Sydadex.Common
Imports Sydadex.Common.Reporting
Imports RennoVel.View
Imports Sydadex.Sql
Imports Sydadex.Wpf
Imports DevExpress.XtraReports.UI

Public Class PrintableReportService
    Implements IPrintableReportService

    Public Sub UpdatePageConfiguration(xtraReport As IServiceProvider, printableReport As PrintableReport) Implements IPrintableReportService.UpdatePageConfiguration
        Dim dxReport = xtraReport.Cast(Of XtraReport)()
        dxReport.Landscape = printableReport.PageConfiguration.IsLandscape
        dxReport.PaperKind = printableReport.PageConfiguration.GetPaperKind()
        dxReport.Margins = printableReport.PageConfiguration.GetMargins()
    End Sub

    Public Sub OnCreateDataset(report As PrintableReport, loadData As Boolean, ds As DataSet) Implements IPrintableReportService.OnCreateDataset
        ' PrintableReportViewModel.IsDataLoaded reads this flag back from the dataset's extended
        ' properties.
        ds.ExtendedProperties.Add("IsDataLoaded", loadData)
        If report.HasLinkedQueries Then
            report.RequestParameters(report.UsedParameters(), report.Catalog)
        End If
    End Sub
End Class
