' Stand-in for DevExpress WPF themes: the palette names the program asks for (the real library can't
' be had here). No WPF types.

Namespace DevExpress.Xpf.Core

Public Class ThemePalette
  Friend Sub New(name As String)
    Me.Name = name
  End Sub

  Public ReadOnly Property Name As String
End Class

Public NotInheritable Class PredefinedThemePalettes
  Private Sub New()
  End Sub

  Public Shared ReadOnly Property SpruceLeaves As New ThemePalette("SpruceLeaves")
End Class

End Namespace
