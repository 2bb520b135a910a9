' Copies a PrintableReport's page setup onto a DevExpress XtraReport: orientation, paper kind and
' margins, all read from its PageConfiguration.
Imports Sydadex.Common
Imports Sydadex.Data
Imports DevExpress.XtraReports.UI

Public Class PrintableReportPageConfigurator
   Implements IPrintableReportPageConfigurator

   Public Sub UpdatePageConfiguration(report As DevExpress.XtraReports.UI.XtraReport, printableReport As PrintableReport) Implements IPrintableReportPageConfigurator.UpdatePageConfiguration
      report.Landscape = printableReport.PageConfiguration.IsLandscape
      report.PaperKind = printableReport.PageConfiguration.GetPaperKind()
      ' Report settings other than these three keep whatever values they already had.
      report.Margins = printableReport.PageConfiguration.GetMargins()
   End Sub

End Class
