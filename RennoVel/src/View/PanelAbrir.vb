' Lets the user reopen a report from the recent-files list or through a bound command. The list is
' the current user's recent files, read once when the panel is built. A double-click on an entry,
' or a call to OpenRecent, hands that entry to whatever ICommand the host bound to
' OpenReportCommand.
Imports System.Windows
Imports System.Windows.Input
Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports RennoVel.Models
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Controls

Namespace View

''' -----------------------------------------------------------------------------
''' <summary>
''' Vista para abrir informes.
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class PanelAbrir
  Inherits PanelArchivo

#Region "Constructores"

  Public Sub New()
    InitializeComponent()
  End Sub

#End Region

#Region "Properties"
  Public Shared ReadOnly OpenReportCommandProperty As DependencyProperty = DependencyProperty.Register("OpenReportCommand", GetType(ICommand), GetType(PanelAbrir))
  Public Property OpenReportCommand As ICommand
    Get
      Return GetValue(OpenReportCommandProperty)
    End Get
    Set(value As ICommand)
      SetValue(OpenReportCommandProperty, value)
    End Set
  End Property

  Public ReadOnly Property RecentPrintableReports As RecentFileCollection(Of ReportingRecentFile) = ReportingUserProperties.Current.RecentFiles
#End Region

  Public Sub OpenRecent(reciente As ReportingRecentFile)
    ' No default command is registered, so OpenReportCommand is Nothing until the host binds one,
    ' and this call fails without it.
    OpenReportCommand.Execute(reciente)
  End Sub

  Private Sub RecentList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
    ' No selection, or an item that is not a ReportingRecentFile, gives Nothing and the
    ' double-click is ignored.
    Dim reciente = TryCast(DirectCast(sender, Controls.ListBox).SelectedItem, ReportingRecentFile)
    If reciente IsNot Nothing Then OpenRecent(reciente)
  End Sub

End Class


End Namespace
