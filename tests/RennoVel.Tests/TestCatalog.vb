Imports Microsoft.Data.Sqlite
Imports RennoVel.View

' The report service is one for the whole program, as Statics holds it: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A temporary folder with a small SQLite catalog: customers and their orders.</summary>
Public Class TestCatalog
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own GUID-named folder under the temp path, so no leftovers from an
    ''' earlier run can collide with it.
    ''' </summary>
    Public ReadOnly Folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RennoVelTests", Guid.NewGuid().ToString("N")))
    Public ReadOnly Location As FileLocation = New FileInfo(Path.Combine(Folder.FullName, "shop.db")).ToFileLocation()

    Public Sub New()
        ' A new report service per instance keeps state from one test out of the next.
        Statics.PrintableReportService = New RennoVel.PrintableReportService()
        Using connection As New SqliteConnection("Data Source=" & Location.Localizator)
            connection.Open()
            Using command = connection.CreateCommand()
                ' Ana (ES) owns orders 10 and 11, and Bob (UK) owns order 12; the row counts and
                ' filters in the tests rely on these values.
                command.CommandText = "CREATE TABLE Customers (Id INTEGER PRIMARY KEY, Name TEXT, Country TEXT);
                    CREATE TABLE Orders (Id INTEGER PRIMARY KEY, CustomerId INTEGER REFERENCES Customers(Id), Total REAL);
                    INSERT INTO Customers VALUES (1, 'Ana', 'ES'), (2, 'Bob', 'UK');
                    INSERT INTO Orders VALUES (10, 1, 5.5), (11, 1, 7), (12, 2, 3);"
                command.ExecuteNonQuery()
            End Using
        End Using
        ' Pooled SQLite connections keep the file open, so clearing the pools releases shop.db for
        ' later opens and for the folder delete.
        SqliteConnection.ClearAllPools()
    End Sub

    ''' <summary>
    ''' A saved report over the catalog: the query Customers, keyed by Customers.Id, with the child
    ''' query Orders.
    ''' </summary>
    Public Function NewReport(Optional parentKey As String = "Customers.Id") As PrintableReport
        Dim customers As New LinkedQuery With {.Name = "Customers"}
        ' The key column's Item is parentKey; passing Orders.CustomerId instead of the default
        ' gives a report that ReportDataTests expects to have no data source.
        customers.Columns.Add(New QueryColumn With {.Name = "Id", .Item = parentKey, .IsKey = True})
        customers.Columns.Add(New QueryColumn With {.Name = "Name", .Item = "Customers.Name"})
        Dim orders As New LinkedQuery With {.Name = "Orders"}
        orders.Columns.Add(New QueryColumn With {.Name = "Total", .Item = "Orders.Total"})
        ' Orders is nested under Customers, which makes it the child query behind the
        ' CustomersOrders relation.
        customers.Items.Add(orders)
        Dim report As New PrintableReport With {.LinkedQueries = New LinkedQueries}
        report.LinkedQueries.Items.Add(customers)
        report.SetCatalog(New Sydadex.Sql.SqliteCatalog(Location), Location)
        ' The starting layout is a fresh XtraReport for these queries, serialized to XML.
        report.Layout = report.CreateNewXtraReport().ToXDocument()
        ' Every call saves to the same Shop.sdxr, overwriting any earlier report in this folder.
        report.SaveAs(File("Shop.sdxr").ToFileLocation())
        Return report
    End Function

    ''' <summary>
    ''' Only a path is built here; the file is not created.
    ''' </summary>
    Public Function File(name As String) As FileInfo
        Return New FileInfo(Path.Combine(Folder.FullName, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        ' The recursive delete removes everything the tests wrote inside the folder; files written
        ' to the temp directory or the mail folder are cleaned up by the tests themselves.
        Folder.Delete(True)
    End Sub
End Class
