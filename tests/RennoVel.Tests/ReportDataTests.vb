Imports System.Drawing.Printing
Imports DevExpress.Drawing
Imports DevExpress.Xpf.Reports.UserDesigner
Imports DevExpress.XtraReports.UI
Imports RennoVel.Models
Imports RennoVel.View

Public Class ReportDataTests

    ''' <summary>
    ''' The view model pairs the report model with a designer document over an XtraReport built
    ''' without loading data; the first argument of CreateXtraReport decides loading, as the
    ''' IsDataLoaded checks below show.
    ''' </summary>
    Private Shared Function ViewModel(report As PrintableReport) As PrintableReportViewModel
        Return New PrintableReportViewModel(report, New ReportDesignerDocument(report.CreateXtraReport(False, True)))
    End Function

    ''' <summary>
    ''' The filter Customers.Country = "ES" matches only Ana in the test catalog.
    ''' </summary>
    Private Shared ReadOnly Spanish As New PredicateBase With {.Column = "Customers.Country", .Value = "ES"}

    <Fact>
    Public Sub ParentAndChildQueriesBecomeRelatedTables()
        Using catalog As New TestCatalog
            ' With data loaded, the report's data source wraps a DataSet whose columns are named
            ' Query_Column, as in Customers_Name.
            Dim ds As DataSet = catalog.NewReport().CreateXtraReport(True, True).DataSource.DataSource
            Dim ana = ds.Tables("Customers").Select("Customers_Name = 'Ana'").Single()
            ' Ana (Id 1) has orders 10 and 11, so the relation named parent plus child,
            ' CustomersOrders, gives two child rows.
            Assert.Equal(2, ana.GetChildRows(ds.Relations("CustomersOrders")).Length)
            Assert.True(ds.ExtendedProperties("IsDataLoaded"))
            ' When the key column reads Orders.CustomerId instead of Customers.Id, the report is
            ' expected to have no data source.
            Assert.Null(catalog.NewReport("Orders.CustomerId").CreateXtraReport(True, True).DataSource)
        End Using
    End Sub

    <Fact>
    Public Sub TheStoredPageSetupIsApplied()
        Using catalog As New TestCatalog
            Dim report = catalog.NewReport()
            report.PageConfiguration = New PageConfiguration With {.PaperKind = "A5", .IsLandscape = True, .MarginLeft = 150}
            Dim dx = report.CreateXtraReport(False, True)
            Assert.Equal(PaperKind.A5, dx.PaperKind)
            Assert.True(dx.Landscape)
            Assert.Equal(150, dx.Margins.Left)
            ' With the first argument False the DataSet is still created, but it is marked as not
            ' loaded.
            Assert.False(dx.DataSource.DataSource.ExtendedProperties("IsDataLoaded"))
        End Using
    End Sub

    <Fact>
    Public Sub SavingCarriesTheDesignerIntoTheFile()
        Using catalog As New TestCatalog
            Dim report = catalog.NewReport()
            Dim vm = ViewModel(report)
            vm.DxReport.PaperKind = PaperKind.Legal
            ' Fractional margins are rounded when saved: 120.4 becomes 120 and 130.6 becomes 131.
            vm.DxReport.Margins = New DXMargins(120.4, 130.6, 140, 150)
            vm.MultiPredicate.Predicados.ReplacePredicates({Spanish})
            ' UpdateModel copies the designer's paper, margins and predicates back into the
            ' report, and only then does saving write them.
            vm.UpdateModel()
            Dim props As New ReportingUserProperties()
            report.SaveAndUpdateRecentFiles(props)
            Dim saved = PrintableReport.Open(report.ActualLocation)
            Assert.Equal("Legal", saved.PageConfiguration.PaperKind)
            Assert.Equal({120, 131, 140, 150}, {saved.PageConfiguration.MarginLeft, saved.PageConfiguration.MarginRight, saved.PageConfiguration.MarginTop, saved.PageConfiguration.MarginBottom})
            Assert.Equal("ES", saved.LinkedQueries.Predicates.Single().Value)
            ' The saved layout must carry no ComponentStorage element, so the data components are
            ' not stored in the file.
            Assert.Null(saved.Layout.GetDescendant("ComponentStorage"))
            ' Saving also records the report first in the recent files list.
            Assert.True(report.ActualLocation.IsSameLocation(props.RecentFiles.First().Location))
        End Using
    End Sub

    <Fact>
    Public Sub AFilterEditRefreshesThePreview()
        Using catalog As New TestCatalog
            Dim vm = ViewModel(catalog.NewReport())
            ' In preview view a change to the predicates reloads the data at once, with no
            ' explicit refresh.
            vm.DxDocument.ViewKind = ReportDesignerDocumentViewKind.Preview
            vm.MultiPredicate.Predicados.Add(Spanish)
            Assert.True(vm.IsDataLoaded)
            Assert.Equal("Ana", vm.DataSet.Tables("Customers").Rows.Cast(Of DataRow).Single()("Customers_Name"))
            ' The preview report shares the designer report's data source rather than holding a
            ' separate copy.
            Assert.Same(vm.DxReport.DataSource, vm.PreviewReport.DataSource)
            ' A value is a parameter of the query, never SQL; @Name takes the report parameter's value.
            vm.PrintableReport.Parameters.Add(New Parameter With {.Name = "Country", .Value = "UK"})
            Dim filter = Sub(value As String)
                             vm.MultiPredicate.Predicados.Remove(vm.MultiPredicate.Predicados.Single())
                             vm.MultiPredicate.Predicados.Add(New PredicateBase With {.Column = "Customers.Country", .Value = value})
                         End Sub
            ' The quote-laden text matches no Country value, so zero rows shows that it was
            ' compared as a literal.
            filter("ES' OR '1'='1")
            Assert.Empty(vm.DataSet.Tables("Customers").Rows)
            ' "@Country" resolves to the report parameter's value "UK", which leaves only Bob.
            filter("@Country")
            Assert.Equal("Bob", vm.DataSet.Tables("Customers").Rows.Cast(Of DataRow).Single()("Customers_Name"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesThePreviewAsPdf()
        Using catalog As New TestCatalog
            Dim report = catalog.NewReport()
            report.ExportOptions = New ReportExportOptions With {.ExportInTempFolder = True, .Title = "Shop sales"}
            Dim vm = ViewModel(report)
            vm.DxDocument.ViewKind = ReportDesignerDocumentViewKind.Preview
            vm.UpdatePreviewCommand.Execute(Nothing)
            ' One second of slack allows for the resolution of file times, and the time filter
            ' picks this run's file among older exports.
            Dim before = Date.Now.AddSeconds(-1)
            vm.ExportCommand.Execute(Nothing)
            ' ExportInTempFolder sends the PDF to the temp directory under the pattern "Shop
            ' (…).pdf".
            Dim pdf = SydadexDirectories.TempDirectory.GetFiles("Shop (*).pdf").Single(Function(f) f.LastWriteTime >= before)
            Dim content = IO.File.ReadAllText(pdf.FullName)
            pdf.Delete()
            Assert.StartsWith("%PDF", content)
            Assert.Contains("Shop sales", content)
            Assert.Contains("Bob", content)
        End Using
    End Sub

    <Fact>
    Public Sub DataMembersComeBackFromTheLayout()
        Using catalog As New TestCatalog
            Dim report = catalog.NewReport()
            Dim dx = report.CreateNewXtraReport()
            ' A nested DataMember is the parent table plus the relation name,
            ' "Customers.CustomersOrders".
            dx.Bands.Add(New DetailReportBand With {.Name = "OrdersBand", .DataMember = "Customers.CustomersOrders"})
            dx.CalculatedFields.Add(New CalculatedField With {.Name = "Twice", .DataMember = "Customers", .Expression = "[Total] * 2"})
            report.Layout = dx.ToXDocument()
            Assert.Null(report.Layout.GetDescendant("ComponentStorage"))
            ' On reopening, the data members are restored from the layout, and the band and the
            ' calculated field are bound to the report's own data source object.
            Dim opened = report.CreateXtraReport(True, True)
            Dim band = opened.Bands.OfType(Of DetailReportBand).Single()
            Assert.Equal("Customers", opened.DataMember)
            Assert.Equal("Customers.CustomersOrders", band.DataMember)
            Assert.Same(opened.DataSource, band.DataSource)
            Assert.Same(opened.DataSource, opened.CalculatedFields.Single().DataSource)
        End Using
    End Sub
End Class
