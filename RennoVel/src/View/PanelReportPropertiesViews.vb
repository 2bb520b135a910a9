' Names the five pages of the report properties panel, from general settings to parameters.
Imports System.Windows.Controls
Imports Sydadex.Common
Imports Sydadex.Wpf
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Reports.UserDesigner
Imports Sydadex.Sql

Namespace View
Public Enum PanelReportPropertiesViews
    General
    PageConfig
    ExportOptions
    AutomateSubmissions
    Parameters
End Enum

End Namespace
