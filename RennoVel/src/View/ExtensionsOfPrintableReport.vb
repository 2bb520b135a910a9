' Builds DevExpress reports from a PrintableReport by loading its layout into a new XtraReport and
' assembling a data set from the report's linked queries. The queries are either run against the
' catalog or turned into empty tables that carry only their schema. Child queries are tied to
' their parent tables by data relations. The finished data set is wrapped in an object data
' source, which becomes the report's data source.
Imports System.Windows
Imports Sydadex.Common
Imports Sydadex.Sql
Imports DevExpress.Diagram.Core
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.DataProcessing

Namespace View


    Public Module ExtensionsOfPrintableReport

        <Runtime.CompilerServices.Extension>
        Public Function EditQuery(report As PrintableReport) As Boolean

            ' Creates an empty query tree bound to the report's catalog on first edit, so the
            ' editor always receives a collection; the method returns whatever the editor returns.
            If report.LinkedQueries Is Nothing Then report.LinkedQueries = New LinkedQueries With {.Catalog = report.Catalog, .ParameterDependent = report}
            Return PanelLinkedQueriesProperties.EditLinkedQueries(report.LinkedQueries, report.Catalog)

        End Function

        <Runtime.CompilerServices.Extension>
        Public Function CreateNewXtraReport(report As PrintableReport) As DevExpress.XtraReports.UI.XtraReport
            ' Loads no data and no layout, so the report gets only the table schema.
            Return report.CreateXtraReport(False, False)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function CreateXtraReport(report As PrintableReport, loadData As Boolean, loadPrintableDocument As Boolean) As DevExpress.XtraReports.UI.XtraReport

            Dim dxReport As New DevExpress.XtraReports.UI.XtraReport()
            dxReport.InitializeProperties()
            If loadPrintableDocument Then dxReport.LoadPrintableDocument(report)

            Dim ds = CreateDataSource(report, loadData)

            ' A null data source means a parent key check failed, and the report is then returned
            ' without data.
            If ds IsNot Nothing Then
                dxReport.ComponentStorage.Add(ds)
                dxReport.DataSource = ds
                dxReport.SetDataMembersFromLayout(report)
            End If

            Return dxReport

        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function CreateDataSource(report As PrintableReport, loadData As Boolean) As DevExpress.DataAccess.DataComponentBase

            Dim ds As New DevExpress.DataAccess.ObjectBinding.ObjectDataSource With {.Name = "DataSource"}

            Dim reportDataSet As New DataSet
            ' An optional registered service gets the first chance to fill the data set.
            Statics.PrintableReportService?.OnCreateDataset(report, loadData, reportDataSet)

            If report.HasLinkedQueries Then
                ' Each parent table must already be in the data set when its children are reached,
                ' so the descendant order has to put parents before children.
                For Each query As LinkedQuery In report.LinkedQueries.AllDescendants
                    Dim dt As DataTable
                    If loadData Then
                        dt = report.Catalog.ExecuteQuery(query.SydadexSql())
                    Else
                        dt = report.Catalog.GetEmptyTable(query.SydadexSql())
                    End If
                    dt.TableName = query.Name

                    dt.ChangeDataSet(reportDataSet)
                    If query.Parent IsNot Nothing Then
                        Dim parent = reportDataSet.Tables(query.Parent.Name)
                        Dim parentKey = query.ParentKeys.Select(Function(x) parent.Columns(x.AliasInterno))
                        Dim childKey = query.ParentKeys.Select(Function(x) dt.Columns(x.AliasInterno))
                        Dim check = parent.CheckUniqueCandidates(parentKey)
                        If check.AreUniqueCandidates Then
                            ' The relation name is the parent name followed by the child name, so
                            ' Orders and Lines give OrdersLines, and the tables are joined on the
                            ' columns named by each ParentKeys entry.
                            reportDataSet.Relations.Add($"{query.Parent.Name}{query.Name}", parentKey.ToArray(), childKey.ToArray())
                        Else
                            UserInteraction.Box(String.Format(Language.Literals.ThePrimaryKeyOfParameterBetweenQuotesIsNotWellDefinedDuplicateRecordsAppear, query.Name))
                            ' A parent key that is not unique aborts the whole data source after
                            ' telling the user, not just this one relation.
                            Return Nothing
                        End If
                    End If

                Next

                ' Without linked queries this assignment is skipped, and the object data source
                ' carries no data set.
                ds.DataSource = reportDataSet

            End If

            Return ds

        End Function

        <Runtime.CompilerServices.Extension>
        Public Function GeneratePDFExportOptions(report As PrintableReport) As DevExpress.XtraPrinting.PdfExportOptions
            Dim pdfExportOptions As New DevExpress.XtraPrinting.PdfExportOptions()
            If report.ExportOptions IsNot Nothing Then
                pdfExportOptions.DocumentOptions.Title = report.ExportOptions.Title
                pdfExportOptions.DocumentOptions.Author = report.ExportOptions.Author
                pdfExportOptions.DocumentOptions.Keywords = report.ExportOptions.KeyWords
                pdfExportOptions.DocumentOptions.Subject = report.ExportOptions.Subject
            End If
            Return pdfExportOptions
        End Function



    End Module

End Namespace
