' Tags a dataset with its load state and, for reports with linked queries, has the report request
' the parameters it uses, passing its catalog.
Imports Sydadex.Data
Imports Sydadex.Wpf

Namespace View
   Public Class PrintableReportDatasetCreationService
      Implements IPrintableReportDatasetCreationService

      Public Sub OnCreateDataset(report As Common.PrintableReport, loadData As Boolean, ds As DataSet) Implements IPrintableReportDatasetCreationService.OnCreateDataset

         ' ExtendedProperties.Add throws if an IsDataLoaded key already exists, so a given dataset
         ' can pass through here only once.
         ds.ExtendedProperties.Add("IsDataLoaded", loadData)

         If report.HasLinkedQueries Then
            report.RequestParameters(report.UsedParameters(), report.Catalog)
         End If
      End Sub

   End Class

End Namespace
