' Stand-in for DevExpress WPF layout control's GroupBox (the real library can't be had here): a plain
' WPF GroupBox, in the assembly the program's XAML names.

Namespace DevExpress.Xpf.LayoutControl

Public Class GroupBox
  Inherits System.Windows.Controls.GroupBox
End Class

End Namespace
