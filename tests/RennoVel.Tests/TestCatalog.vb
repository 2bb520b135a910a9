Imports Microsoft.Data.Sqlite

''' <summary>A temporary folder with a small SQLite catalog: customers and their orders.</summary>
Public Class TestCatalog
    Implements IDisposable

    Public ReadOnly Folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RennoVelTests", Guid.NewGuid().ToString("N")))
    Public ReadOnly Location As FileLocation = New FileInfo(Path.Combine(Folder.FullName, "shop.db")).ToFileLocation()

    Public Sub New()
        Using connection As New SqliteConnection("Data Source=" & Location.Localizator)
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = "CREATE TABLE Customers (Id INTEGER PRIMARY KEY, Name TEXT, Country TEXT);
                    CREATE TABLE Orders (Id INTEGER PRIMARY KEY, CustomerId INTEGER REFERENCES Customers(Id), Total REAL);
                    INSERT INTO Customers VALUES (1, 'Ana', 'ES'), (2, 'Bob', 'UK');
                    INSERT INTO Orders VALUES (10, 1, 5.5), (11, 1, 7), (12, 2, 3);"
                command.ExecuteNonQuery()
            End Using
        End Using
        SqliteConnection.ClearAllPools()
    End Sub

    Public Function File(name As String) As FileInfo
        Return New FileInfo(Path.Combine(Folder.FullName, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        Folder.Delete(True)
    End Sub
End Class
