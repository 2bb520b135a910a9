' Names the three views of the linked-queries properties panel: a design view and two SQL views.
Imports Sydadex.Common
Imports Sydadex.Wpf
Imports DevExpress.Diagram.Core
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Diagram
Imports System.Windows
Imports System.Windows.Controls

Namespace View
Public Enum PanelLinkedQueriesPropertiesViews
    Design
    SydadexSQL
    SQL
End Enum
End Namespace
