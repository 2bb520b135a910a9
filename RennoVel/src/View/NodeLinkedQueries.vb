' Builds the tree node for a LinkedQueries collection. Its children come from the collection's
' Items, and each child is wrapped in a NodeLinkedQuery that receives this same collection. Its
' single command creates a new query. The INodeContainer members pass the tree's add, insert and
' remove requests on to the collection through its IContainer(Of ILinkedQuery) interface.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Sydadex.Wpf

Namespace View
''' <summary>
''' Nodo que representa a las consultas enlazadas en el SGR.
''' </summary>
Public Class NodeLinkedQueries
    Inherits Nodo
    Implements INodeContainer(Of LinkedQuery)

    Public Sub New(ByVal lqs As LinkedQueries)
        LinkedQueries = lqs
        AllowDrop = True
        MostrarComoPadre = False
        ' The lambda reads lqs.Items when it is invoked, not when the constructor runs, so it
        ' returns whatever the collection holds at that moment.
        ObtenedorHijos = Function() lqs.Items
        ConstructorNodos = Function(lq) New NodeLinkedQuery(lq, LinkedQueries)
        Comandos = {NewQueryCommand}
    End Sub
#Region "Miembros de query enlazada"
    Public ReadOnly LinkedQueries As LinkedQueries

    Friend ReadOnly NewQueryCommand As New Comando(Sydadex.Common.Language.Literals.NewQuery, AddressOf NewQuery, Nothing)

    Friend Sub NewQuery()
        CType(Me, INodeContainer(Of LinkedQuery)).AddNewChild(LinkedQueries.NewQuery())
    End Sub

    ''' <summary>
    ''' Shows the query-properties dialog for a fresh LinkedQuery built on cat. If the dialog is
    ''' confirmed, the catalog is set again on the panel's query before it is returned. If the
    ''' dialog is cancelled, the function returns Nothing, so callers must check for it.
    ''' </summary>
    Public Shared Function CreateNewQuery(cat As ICommonCatalog) As LinkedQuery
        Dim lq As New LinkedQuery(cat)

        Dim options As New Wpf.Reports.PanelQueryPropertiesOptions(lq)
        Dim panel As New Wpf.Reports.PanelQueryProperties(options)

        If Wpf.Paneles.VentanaBase.MostrarVentana(panel) Then
            panel.Query.Catalog = cat
            Return panel.Query
        Else
            Return Nothing
        End If
    End Function

    Private Sub CreateFirstQueryIfNeeded()
        ' A first query is created only when Items has no entries, and EmptyIfNull is used so that
        ' an unset list takes the same path as an empty one.
        If LinkedQueries.Items.EmptyIfNull.Count = 0 Then
            NewQuery()
        End If
    End Sub
#End Region
#Region "Operaciones sobre el modelo"
    Public Sub AddItemInModel(item As LinkedQuery) Implements INodeContainer(Of LinkedQuery).AddItemInModel
        ' AddItem, InsertItem and RemoveItem are reached through the IContainer(Of ILinkedQuery)
        ' interface, which is why LinkedQueries is cast in each of these methods.
        CType(LinkedQueries, IContainer(Of ILinkedQuery)).AddItem(item)
    End Sub

    Public Sub InsertItemInModel(item As LinkedQuery, indexItem As LinkedQuery) Implements INodeContainer(Of LinkedQuery).InsertItemInModel
        CType(LinkedQueries, IContainer(Of ILinkedQuery)).InsertItem(item, indexItem)
    End Sub

    Public Sub RemoveItemFromModel(item As LinkedQuery) Implements INodeContainer(Of LinkedQuery).RemoveItemFromModel
        CType(LinkedQueries, IContainer(Of ILinkedQuery)).RemoveItem(item)
    End Sub
#End Region
End Class
End Namespace
