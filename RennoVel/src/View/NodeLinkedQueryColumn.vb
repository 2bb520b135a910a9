' Builds the tree node for a query column, showing key columns in bold. The popup gets "make key"
' and "remove key" entries ahead of the inherited items. The two commands carry opposite IsKey
' conditions, and both go through ChangeIsKey, which updates IsKey and the font weight together.
Imports System.Windows
Imports Sydadex.Common
Imports Sydadex.Wpf

Namespace View
''' <summary>
''' Nodo visual que representa a una columna de una consulta dentro 
''' del Modelo de Datos.
''' </summary>
Public Class NodeLinkedQueryColumn
    Inherits Wpf.Reports.NodeColumn

    Public Sub New(col As QueryColumn)
        MyBase.New(col)
        UpdateFontWeight()
        ' The key commands are placed in front of the PopupItems already set by the base
        ' constructor.
        PopupItems = {CrearBarItem(MakeKeyCommand, True),
                      CrearBarItem(RemoveKeyCommand, True)}.
                      Concat(PopupItems)
    End Sub

    Private Sub UpdateFontWeight()
        If Column.IsKey Then
            FontWeight = FontWeights.Bold
        Else
            FontWeight = FontWeights.Normal
        End If
    End Sub

    Private Sub ChangeIsKey(isKey As Boolean)
        Column.IsKey = isKey
        UpdateFontWeight()
    End Sub

    Private ReadOnly MakeKeyCommand As New Comando(Sydadex.Common.Language.Literals.ConvertIntoKey,
                                                   Sub() ChangeIsKey(True),
                                                   Function() Not Column.IsKey)

    Private ReadOnly RemoveKeyCommand As New Comando(Sydadex.Common.Language.Literals.RemoveKey,
                                                     Sub() ChangeIsKey(False),
                                                     Function() Column.IsKey)
End Class
End Namespace
