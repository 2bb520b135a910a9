' Builds the tree node for one LinkedQuery, whose children are its result columns followed by any
' nested linked queries. NodeGenerator turns columns into NodeLinkedQueryColumn nodes and nested
' queries into NodeLinkedQuery nodes. These child nodes share the same top-level LinkedQueries
' collection, which is used whenever a new query is created. The commands edit the query's
' properties, add a nested query or a calculated column, show values, or delete the node. Between
' OnItemOperationStarted and OnItemOperationCompleted, OnQueryNeedUpdate skips the base refresh.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Sydadex.Wpf

Namespace View
''' <summary>
''' Nodo que representa a una consulta enlazada dentro del Modelo de Datos.
''' </summary>
Public Class NodeLinkedQuery
    Inherits Wpf.Reports.NodeQuery
    Implements INodeReorganizable(Of LinkedQuery)
    Implements INodeContainer(Of LinkedQuery)
    Implements INodeContainerOnItemOperations(Of QueryColumn)

#Region "Constructor"
    Public ReadOnly ParentLinkedQueries As LinkedQueries

    Private ReadOnly Property Item As LinkedQuery Implements INodeReorganizable(Of LinkedQuery).Item
        Get
            Return Query
        End Get
    End Property

    Public Sub New(lq As LinkedQuery, parentLqs As LinkedQueries)
        MyBase.New(lq)
        ParentLinkedQueries = parentLqs
        ' Columns are listed before nested queries, and EmptyIfNull lets a query with no nested
        ' list still show its columns.
        ObtenedorHijos = Function() Enumerable.Concat(lq.Columns.Cast(Of Object), lq.Items.EmptyIfNull)
        ConstructorNodos = AddressOf NodeGenerator
        Comandos = {EditQueryCommand, NewQueryCommand, NewCalculatedColumnCommand, DisplayValuesCommand, DeleteCommand}
        ComandoDobleClick = EditQueryCommand
        ComandoSup = DeleteCommand
    End Sub

    Protected Overrides Sub OnQueryNeedUpdate()
        ' Keeps at least one key column. If no column is a key, the first dimension is marked as
        ' key. For example, with one measure and dimensions B and C, B becomes the key. With no
        ' dimensions, nothing changes. This step runs even while a column operation is in
        ' progress.
        If Item.Columns.All(Function(col) Not col.IsKey) Then
            Dim firstDimension = Item.Columns.Dimensiones.FirstOrDefault
            If firstDimension IsNot Nothing Then
                firstDimension.IsKey = True
            End If
        End If
        If Not _IsPerformingColumnOperation Then
            MyBase.OnQueryNeedUpdate()
        End If
    End Sub
#End Region
#Region "Miembro (Comandos, etc.)"
    Public ReadOnly Property EditQueryCommand As New Comando(Sydadex.Common.Language.Literals.Properties, AddressOf EditQuery, Nothing)
    Public ReadOnly Property NewQueryCommand As New Comando(Sydadex.Common.Language.Literals.NewQuery, AddressOf NewQuery, Nothing)
    Public ReadOnly Property DisplayValuesCommand As New Comando(Sydadex.Common.Language.Literals.ShowValues, AddressOf DisplayValues, Nothing)
    Public ReadOnly Property NewCalculatedColumnCommand As New Comando(Sydadex.Common.Language.Literals.NewCalculatedColumn, Sub() Wpf.Reports.MetodosColumnas.NuevaColumnaCalculada(Query.Columns), Nothing)
    Public ReadOnly Property DeleteCommand As New Comando(Sydadex.Common.Language.Literals.Delete, AddressOf Delete, Nothing) With {.Icono = Recursos.BitmapImage("/Resources/img/16x16/delete2.png")}

    Private Function NodeGenerator(child As Object) As Nodo
        If TypeOf child Is QueryColumn Then
            Return New NodeLinkedQueryColumn(child)
        ElseIf TypeOf child Is LinkedQuery Then
            Return New NodeLinkedQuery(child, ParentLinkedQueries)
        ElseIf TypeOf child Is Nodo Then
            ' A child that is already a node is returned unchanged, and any other child type
            ' throws.
            Return child
        Else
            Throw New NotImplementedException
        End If
    End Function

    Private Sub EditQuery()
        Dim options As New Wpf.Reports.PanelQueryPropertiesOptions(Item)
        Dim panel As New Wpf.Reports.PanelQueryProperties(options)
        If Wpf.Paneles.VentanaBase.MostrarVentana(panel) Then
            ' The panel's query is copied into the existing Item by serializing and then
            ' deserializing it. The node therefore keeps the same Item object and refreshes
            ' afterwards.
            panel.Query.SydadexSerialize.SydadexDeserializeInto(Item, Nothing)
            Actualizar()
        End If
    End Sub

    Private Sub NewQuery()
        ' The shared top-level collection creates the query, which is then added to this query's
        ' nested items in the model and passed to the base AddItem.
        Dim lq As LinkedQuery = ParentLinkedQueries.NewQuery()
        CType(Item, IContainer(Of ILinkedQuery)).AddItem(lq)
        MyBase.AddItem(lq)
    End Sub

    Private Sub DisplayValues()
        Wpf.Paneles.PanelValores.Mostrar(Item.Catalog, Item.SydadexSql)
    End Sub

    ''' <summary>
    ''' Eliminar esta consulta del árbol, así como del modelo.
    ''' </summary>
    Friend Sub Delete()
        ' The parent node decides where the query is removed from in the model: a parent query or
        ' the top-level collection. With any other parent, only the tree node is removed.
        If TypeOf NodoPadre Is NodeLinkedQuery Then
            CType(CType(NodoPadre, NodeLinkedQuery).Item, IContainer(Of ILinkedQuery)).RemoveItem(Item)
        ElseIf TypeOf NodoPadre Is NodeLinkedQueries Then
            CType(CType(NodoPadre, NodeLinkedQueries).LinkedQueries, IContainer(Of ILinkedQuery)).RemoveItem(Item)
        End If
        RemoveNode()
        NotifyNodeChanged()
    End Sub
#End Region
#Region "Soltar columna"
    Friend Sub DropBusinessItem(bi As ICommonBusinessItem)
        If Not bi.EsCarpeta AndAlso Not bi.EsFiltro Then
            ' Folders and filters are ignored, and any other business item is added as a column.
            Item.Columns.AddColumna(bi)
            Actualizar()
        End If
    End Sub
#End Region
#Region "Operaciones sobre el modelo"
    Public Sub AddItemInModel(item As LinkedQuery) Implements INodeContainer(Of LinkedQuery).AddItemInModel
        CType(Me.Item, IContainer(Of ILinkedQuery)).AddItem(item)
    End Sub

    Public Sub InsertItemInModel(item As LinkedQuery, indexItem As LinkedQuery) Implements INodeContainer(Of LinkedQuery).InsertItemInModel
        CType(Me.Item, IContainer(Of ILinkedQuery)).InsertItem(item, indexItem)
    End Sub

    Public Sub RemoveItemFromModel(item As LinkedQuery) Implements INodeContainer(Of LinkedQuery).RemoveItemFromModel
        CType(Me.Item, IContainer(Of ILinkedQuery)).RemoveItem(item)
    End Sub

    ''' <summary>
    ''' This is a plain flag rather than a counter, so with nested Started/Completed pairs it is
    ''' cleared at the first Completed.
    ''' </summary>
    Private _IsPerformingColumnOperation As Boolean

    Public Sub OnItemOperationStarted() Implements INodeContainerOnItemOperations(Of QueryColumn).OnItemOperationStarted
        _IsPerformingColumnOperation = True
    End Sub

    Public Sub OnItemOperationCompleted() Implements INodeContainerOnItemOperations(Of QueryColumn).OnItemOperationCompleted
        _IsPerformingColumnOperation = False
    End Sub
#End Region
End Class
End Namespace
