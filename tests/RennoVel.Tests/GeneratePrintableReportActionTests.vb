Imports System.IO.Compression
Imports RennoVel

Public Class GeneratePrintableReportActionTests

    Private Shared Function Job(catalog As TestCatalog, kind As FileExtensions) As GeneratePrintableReportAction
        catalog.NewReport()
        Return New GeneratePrintableReportAction With {.SourceFile = catalog.File("Shop.sdxr"), .OutputDirectory = catalog.Folder, .Name = "Out", .Extension = kind}
    End Function

    <Fact>
    Public Sub EachFormatIsWrittenWithTheReportsRows()
        Using catalog As New TestCatalog
            For Each kind In {FileExtensions.PDF, FileExtensions.Text, FileExtensions.CSV, FileExtensions.Excel_xlsx, FileExtensions.HTML}
                ' Saved as the job panel saves it, read as the job engine reads it.
                Dim action As GeneratePrintableReportAction = Job(catalog, kind).SydadexSerialize().SydadexDeserialize(Of EngineAction)()
                ' Each format goes through the full save and load round trip before it runs, so a
                ' property that is lost in serialization shows up here as a missing file or
                ' missing rows.
                action.Invoke(New EngineContext)
                Dim content As String
                If kind = FileExtensions.XLSX Then
                    ' An xlsx file is a zip package whose parts are text, so every entry is read
                    ' and joined before the names are searched.
                    Using zip = ZipFile.OpenRead(action.OutputFile.FullName)
                        content = String.Concat(zip.Entries.Select(Function(e) New StreamReader(e.Open()).ReadToEnd()))
                    End Using
                Else
                    content = IO.File.ReadAllText(action.OutputFile.FullName)
                End If
                ' The output path is OutputDirectory plus Name plus the format's extension, for
                ' example the catalog folder plus "Out" plus ".csv".
                Assert.Equal(catalog.File("Out" & kind.GetExtension()).FullName, action.OutputFile.FullName)
                Assert.Contains("Ana", content)
                Assert.Contains("Bob", content)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheOutputFileIsNamedAsTheJobSays()
        Using catalog As New TestCatalog
            Dim action = Job(catalog, FileExtensions.CSV)
            ' With an empty Name the file takes the base name of the source, so Shop.sdxr becomes
            ' Shop.csv.
            action.Name = ""
            Assert.Equal("Shop.csv", action.OutputFile.Name)
            ' AttachTimestamp appends a space and the action's CurrentDate in filename form,
            ' giving "Shop <date>.csv".
            action.AttachTimestamp = True
            Assert.Equal($"Shop {action.CurrentDate.IsoDateForFilename()}.csv", action.OutputFile.Name)
            ' Without an output directory the file goes to the program's temp directory, outside
            ' the catalog folder, so the test deletes it itself.
            action.OutputDirectory = Nothing
            action.Invoke(New EngineContext)
            Assert.Equal(SydadexDirectories.TempDirectory.FullName, action.OutputFile.DirectoryName)
            Assert.True(action.OutputFile.Exists)
            action.OutputFile.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub TheFileIsMailedWhenAsked()
        Using catalog As New TestCatalog
            ' The mail is expected as an .eml file in a "mail" folder under the base directory;
            ' the folder is cleared first so Single sees only this run's message.
            Dim pickup = New DirectoryInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail"))
            If pickup.Exists Then pickup.Delete(True)
            Dim action = Job(catalog, FileExtensions.CSV)
            action.SendMail = True
            ' One string holds two addresses separated by a semicolon; the check for bob shows
            ' that the address after the semicolon reaches the message.
            action.ToAdresses = {"ana@example.com;bob@example.com"}
            action.Subject = "Sales"
            action.Invoke(New EngineContext)
            Dim mail = IO.File.ReadAllText(pickup.GetFiles("*.eml").Single().FullName)
            Assert.Contains("bob@example.com", mail)
            Assert.Contains("Subject: Sales", mail)
            ' The attachment is the generated Out.csv, so its name appears in the message text.
            Assert.Contains("Out.csv", mail)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingSourceOrAnUnsupportedFormatIsAnError()
        Using catalog As New TestCatalog
            ' An action with no SourceFile fails with SydadexException before anything is written.
            Assert.Throws(Of SydadexException)(Sub() Call New GeneratePrintableReportAction().Invoke(New EngineContext))
            Dim action = Job(catalog, FileExtensions.Word_docx)
            Assert.Throws(Of NotImplementedException)(Sub() action.Invoke(New EngineContext))
            ' The Word export throws before any output is written, so no partial file is left
            ' behind.
            Assert.False(action.OutputFile.Exists)
        End Using
    End Sub
End Class
