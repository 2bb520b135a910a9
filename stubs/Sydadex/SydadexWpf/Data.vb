' Stand-in for the maker's WPF framework: the interfaces of the report services that set a
' layout's page setup and that prepare a report's dataset.
Namespace Sydadex.Data
Public Interface IPrintableReportPageConfigurator
  Sub UpdatePageConfiguration(report As DevExpress.XtraReports.UI.XtraReport, printableReport As PrintableReport)
End Interface

Public Interface IPrintableReportDatasetCreationService
  Sub OnCreateDataset(report As PrintableReport, loadData As Boolean, ds As DataSet)
End Interface
End Namespace
