' Panel for starting a new report that adds only a NewReportCommand dependency property,
' registered on PanelNuevo with no default value, so the host binds the command that actually
' creates the report.
Imports RennoVel.Models
Imports System.Windows
Imports System.Windows.Input
Imports Sydadex.Wpf


Namespace View

''' -----------------------------------------------------------------------------
''' <summary>
''' Vista integrada en la aplicación para la creación nuevos informes.
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class PanelNuevo
  Inherits PanelArchivo

  Public Shared ReadOnly NewReportCommandProperty As DependencyProperty = DependencyProperty.Register("NewReportCommand", GetType(ICommand), GetType(PanelNuevo))

  Public Sub New()
    InitializeComponent()
  End Sub

  Public Property NewReportCommand As ICommand
    Get
      Return GetValue(NewReportCommandProperty)
    End Get
    Set(value As ICommand)
      SetValue(NewReportCommandProperty, value)
    End Set
  End Property
End Class
End Namespace
