' Registers the report service in shared statics before handing startup to the library's WPF
' launcher.
Imports System.Windows
Imports Sydadex.Common.User
Imports Sydadex.Sql.Queries
Imports Sydadex.Wpf

Module StartRennoVel
    <STAThread>
    Public Sub Main(params() As String)
        Common.Statics.PrintableReportService = New PrintableReportService()
        Sydadex.Wpf.Start.Main(Of Application)()
    End Sub
End Module
