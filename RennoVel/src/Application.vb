' Hosts the RennoVel WPF application on the Sydadex base, supplying the main window, the
' DevExpress theme palette and the user-properties store that holds recent files.
Imports Sydadex.Common
Imports Sydadex.Wpf

Public Class Application
    Inherits Wpf.SydadexApplication

    Public Shared Shadows ReadOnly Property Current As Application
        Get
            ' Returns Nothing when the running application is not of this type.
            Return TryCast(SydadexApplication.Current, Application)
        End Get
    End Property

    Public Overrides Function NewMainWindow() As Windows.Window
        Return New View.MainWindow()
    End Function

    Public Overrides ReadOnly Property ThemePaletteName As String
        Get
            Return DevExpress.Xpf.Core.PredefinedThemePalettes.SpruceLeaves.Name
        End Get
    End Property

    Protected Overrides Function ReadUserProperties() As IUserProperties(Of RecentFile)
        Return Models.ReportingUserProperties.Current
    End Function

End Class
