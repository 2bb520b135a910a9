Imports RennoVel.Models
Imports Sydadex.Sql

Public Class SettingsTests

    <Fact>
    Public Sub SettingsAreReadUnderTheCurrentAndTheOldName()
        Using catalog As New TestCatalog
            Dim written As New ReportingUserProperties()
            ' The True argument is expected to add the entry, since the read below finds exactly
            ' one entry, for a.sdxr.
            written.RecentFiles.FindRecentFile(catalog.File("a.sdxr").ToFileLocation(), True)
            Dim current = written.SydadexSerialize()
            ' The root element name is XML-encoded, with spaces as _x0020_; replacing it produces
            ' a file written under the old name USER PROPERTIES.
            Dim old = current.Replace("REPORTING_x0020_USER_x0020_PROPERTIES", "USER_x0020_PROPERTIES")
            ' This guard ensures the replace really matched, so the loop tests two different
            ' files.
            Assert.NotEqual(current, old)
            For Each settings In {current, old}
                catalog.File("settings.xml").WriteText(settings)
                Dim read = UserProperties(Of ReportingRecentFile).Read(Of ReportingUserProperties)(catalog.File("settings.xml"))
                Assert.Equal(catalog.File("a.sdxr").FullName, read.RecentFiles.Single().Location.Localizator)
            Next
            ' A file whose root has any other name is rejected with SydadexException.
            catalog.File("settings.xml").WriteText(current.Replace("REPORTING_x0020_USER_x0020_PROPERTIES", "OTHER"))
            Assert.Throws(Of SydadexException)(Function() UserProperties(Of ReportingRecentFile).Read(Of ReportingUserProperties)(catalog.File("settings.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub ARecentEntryReopensItsReport()
        Using catalog As New TestCatalog
            Dim report As New PrintableReport()
            ' No catalog object is passed, only its location, and the reopened report must still
            ' carry that location.
            report.SetCatalog(Nothing, catalog.Location)
            report.SaveAs(catalog.File("r.sdxr").ToFileLocation())
            Dim recent As New ReportingRecentFile With {.Location = catalog.File("r.sdxr").ToFileLocation()}
            ' Abrir returns a general object; IsType checks that it is a PrintableReport and
            ' returns it typed.
            Dim reopened = Assert.IsType(Of PrintableReport)(recent.Abrir())
            Assert.Equal(catalog.Location.Localizator, reopened.CatalogLocation.Localizator)
        End Using
    End Sub

    <Fact>
    Public Sub TheCatalogLanguageGoesThroughTheIndexer()
        Using catalog As New TestCatalog
            Dim props As New ReportingUserProperties()
            ' With no catalog the indexer gives Invariant on a fresh instance, and setting it
            ' through Nothing must not throw.
            Assert.Equal(Languages.Invariant, props(Nothing))
            props(Nothing) = Languages.Spanish
            Dim cat As New SqliteCatalog(catalog.Location)
            ' Setting the language for a catalog writes it into the catalog itself, as
            ' GetCatalogPreferredLanguage reads it back.
            props(cat) = Languages.Spanish
            Assert.Equal(Languages.Spanish, cat.GetCatalogPreferredLanguage())
            Assert.Equal(Languages.Spanish, props(cat))
        End Using
    End Sub
End Class
