' Stand-in for DevExpress data access: the data source components a report keeps (the real library
' can't be had here). No WPF: this part runs under Mono.

Namespace DevExpress.DataAccess

Public MustInherit Class DataComponentBase
  Inherits Component

  Public Property Name As String
End Class

End Namespace

Namespace DevExpress.DataAccess.ObjectBinding

''' <summary>A data source over an object; reports read a DataSet from it.</summary>
Public Class ObjectDataSource
  Inherits DataComponentBase

  Public Property DataSource As Object
End Class

End Namespace
