' Stand-in for the maker's WPF framework: the node tree (Nodo, its container interfaces, the query
' and column nodes, TreeViewExtendido) and the catalog tree that hands business items to the panel
' it sits in (ControlCatalogo, NodeCatalogItem, IBusinessItemReceiver).
Namespace Sydadex.Wpf
' A tree node; its children are the objects of ObtenedorHijos made nodes by ConstructorNodos.
Public Class Nodo
  Inherits TreeViewItem

  Public Property ObtenedorHijos As Func(Of IEnumerable)
  Public Property ConstructorNodos As Func(Of Object, Nodo)
  Public Property ComandoDobleClick As Comando
  Public Property ComandoSup As Comando ' the Delete key
  ' False: as a tree's root the node is not shown, its children are.
  Public Property MostrarComoPadre As Boolean = True
  Public Property NodoPadre As Nodo
  Friend Contenedor As ItemsControl = Me ' this node, or the tree for a root not shown

  ' The caption; Nothing leaves the header.
  Protected Overridable ReadOnly Property Texto As String

  Public WriteOnly Property Comandos As IEnumerable(Of Comando)
    Set(value As IEnumerable(Of Comando))
      PopupItems = value.EmptyIfNull().Select(Function(c) CrearBarItem(c, False))
    End Set
  End Property

  ' The context menu.
  Public Property PopupItems As IEnumerable(Of MenuItem)
    Get
      Return If(ContextMenu?.Items.Cast(Of MenuItem).ToList(), New List(Of MenuItem))
    End Get
    Set(value As IEnumerable(Of MenuItem))
      Dim items = value.EmptyIfNull().ToList()
      ContextMenu = If(ContextMenu, New ContextMenu)
      ContextMenu.Items.Clear()
      items.ForEach(Sub(mi) ContextMenu.Items.Add(mi))
    End Set
  End Property

  ' With hideWhenDisabled the item shows only while the command can run.
  Public Shared Function CrearBarItem(cmd As Comando, hideWhenDisabled As Boolean) As MenuItem
    Dim mi As New MenuItem With {.Header = cmd.Texto, .Command = cmd}
    If cmd.Icono IsNot Nothing Then mi.Icon = New Image With {.Source = cmd.Icono, .Width = 16}
    If hideWhenDisabled Then mi.SetBinding(VisibilityProperty, New Binding("IsEnabled") With {.RelativeSource = RelativeSource.Self, .Converter = New BooleanToVisibilityConverter})
    Return mi
  End Function

  ' Reads the caption again and rebuilds the children.
  Public Overridable Sub Actualizar()
    Header = If(Texto, Header)
    If ObtenedorHijos Is Nothing OrElse ConstructorNodos Is Nothing Then Return
    Contenedor.Items.Clear()
    For Each o In If(ObtenedorHijos(), New Object() {})
      Agregar(ConstructorNodos(o))
    Next
  End Sub

  Private Sub Agregar(n As Nodo)
    n.NodoPadre = Me
    Contenedor.Items.Add(n)
    n.Actualizar()
  End Sub

  ' Shows (and selects) a child node for obj; the model is not changed.
  Public Function AddItem(obj As Object) As Nodo
    Dim n = ConstructorNodos(obj)
    Agregar(n)
    IsExpanded = True
    n.IsSelected = True
    Return n
  End Function

  Public Sub RemoveNode()
    TryCast(Parent, ItemsControl)?.Items.Remove(Me)
  End Sub

  ' Reads the captions of this node and its ancestors again.
  Public Sub NotifyNodeChanged()
    Header = If(Texto, Header)
    NodoPadre?.NotifyNodeChanged()
  End Sub

  Private Sub Ejecutar(cmd As Comando, e As RoutedEventArgs)
    If IsSelected AndAlso Not e.Handled AndAlso cmd?.CanExecute(Nothing) Then e.Handled = True : cmd.Execute(Nothing)
  End Sub

  Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
    MyBase.OnMouseDoubleClick(e)
    Ejecutar(ComandoDobleClick, e)
  End Sub

  Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
    If e.Key = Key.Delete Then Ejecutar(ComandoSup, e)
    If Not e.Handled Then MyBase.OnKeyDown(e)
  End Sub
End Class

Public Interface INodeContainer(Of T)
  Sub AddItemInModel(item As T)
  Sub InsertItemInModel(item As T, indexItem As T)
  Sub RemoveItemFromModel(item As T)
End Interface

Public Interface INodeReorganizable(Of T)
  ReadOnly Property Item As T
End Interface

' Told before and after its item's node changes the item in its model.
Public Interface INodeContainerOnItemOperations(Of T)
  Sub OnItemOperationStarted()
  Sub OnItemOperationCompleted()
End Interface

Public Module NodeExtensions
  ' Adds item to the container's model, then shows its node.
  <Extension>
  Public Sub AddNewChild(Of T)(container As INodeContainer(Of T), item As T)
    container.AddItemInModel(item)
    CType(container, Nodo).AddItem(item)
  End Sub

  ' d and its ancestors, visual or logical.
  Friend Iterator Function Ancestros(d As DependencyObject) As IEnumerable(Of DependencyObject)
    While d IsNot Nothing
      Yield d
      d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
    End While
  End Function
End Module
End Namespace

Namespace Sydadex.Wpf.Reports
' OnQueryNeedUpdate runs once after the query's columns change (a reload changes them many times).
Public Class NodeQuery
  Inherits Nodo

  Private _Pendiente As Boolean

  Public Sub New(q As LinkedQuery)
    Query = q
    AddHandler q.Columns.CollectionChanged, Sub()
      If _Pendiente Then Return
      _Pendiente = True
      Dispatcher.InvokeAsync(Sub()
        _Pendiente = False
        OnQueryNeedUpdate()
      End Sub)
    End Sub
  End Sub

  Public ReadOnly Property Query As LinkedQuery

  Protected Overrides ReadOnly Property Texto As String
    Get
      Return Query.Name
    End Get
  End Property

  Public Overrides Sub Actualizar()
    MyBase.Actualizar()
    IsExpanded = True
  End Sub

  Protected Overridable Sub OnQueryNeedUpdate()
    Actualizar()
  End Sub
End Class

' Delete removes the column from its query.
Public Class NodeColumn
  Inherits Nodo

  Public Sub New(col As QueryColumn)
    Column = col
    ComandoSup = New Comando(Literals.Delete, AddressOf Borrar, Nothing)
    Comandos = {ComandoSup}
  End Sub

  Public ReadOnly Property Column As QueryColumn

  Protected Overrides ReadOnly Property Texto As String
    Get
      Return Column.Name
    End Get
  End Property

  Private Sub Borrar()
    Dim ops = TryCast(NodoPadre, INodeContainerOnItemOperations(Of QueryColumn))
    ops?.OnItemOperationStarted()
    TryCast(NodoPadre, NodeQuery)?.Query.Columns.Remove(Column)
    ops?.OnItemOperationCompleted()
    RemoveNode()
  End Sub
End Class

Public Interface IBusinessItemReceiver
  Sub RecibirObjeto(o As ICommonBusinessItem)
  Sub OnLocalizeBussinesItem()
End Interface

Public Interface IControlWithCatalogView
  Function TreeViewCatalog() As TreeView
End Interface

' The catalog's root (not shown) or a business item; double-click or drag hands an item on.
Public Class NodeCatalogItem
  Inherits Nodo

  Public Sub New(cat As ICommonCatalog)
    MostrarComoPadre = False
    ObtenedorHijos = Function() cat?.BusinessItems
    ConstructorNodos = Function(o) New NodeCatalogItem(CType(o, ICommonBusinessItem))
  End Sub

  Public Sub New(bi As ICommonBusinessItem)
    Item = bi
    ObtenedorHijos = Function() bi.Children
    ConstructorNodos = Function(o) New NodeCatalogItem(CType(o, ICommonBusinessItem))
    If Not bi.EsCarpeta Then ComandoDobleClick = New Comando(Sub() Ancestros(Me).OfType(Of IBusinessItemReceiver).FirstOrDefault()?.RecibirObjeto(bi))
  End Sub

  Public ReadOnly Property Item As ICommonBusinessItem

  Protected Overrides ReadOnly Property Texto As String
    Get
      Return Item?.Name
    End Get
  End Property

  Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
    MyBase.OnMouseMove(e)
    If e.LeftButton = MouseButtonState.Pressed AndAlso IsSelected AndAlso Item IsNot Nothing AndAlso Not e.Handled Then
      e.Handled = True
      DragDrop.DoDragDrop(Me, New DataObject(GetType(ICommonBusinessItem), Item), DragDropEffects.Copy)
    End If
  End Sub
End Class

' The catalog of the panel it sits in (its ICommonCatalog property).
Public Class ControlCatalogo
  Inherits TreeViewExtendido

  Public Sub New()
    AllowDrop = False
  End Sub

  Public Function TreeViewCatalog() As TreeView
    Return Me
  End Function
End Class
End Namespace

Namespace Sydadex.Wpf.Controls
' On load its root NodoPadre, a TipoArbol, is made with the property of the panel it sits in
' whose type the constructor takes. A business item dropped on it goes to the panel's IBusinessItemReceiver.
Public Class TreeViewExtendido
  Inherits TreeView

  Public Sub New()
    AllowDrop = True
    AddHandler Loaded, Sub() Construir()
  End Sub

  Public Property TipoArbol As Type
  Public Property NodoPadre As Nodo

  Private Sub Construir()
    Dim panel = Ancestros(Me).OfType(Of PanelBase).FirstOrDefault()
    If NodoPadre IsNot Nothing OrElse TipoArbol Is Nothing OrElse panel Is Nothing Then Return
    NodoPadre = (From c In TipoArbol.GetConstructors() Where c.GetParameters().Length = 1
                 From p In panel.GetType().GetProperties() Where c.GetParameters()(0).ParameterType.IsAssignableFrom(p.PropertyType) AndAlso p.GetIndexParameters().Length = 0
                 Select CType(c.Invoke({p.GetValue(panel)}), Nodo)).FirstOrDefault()
    If NodoPadre Is Nothing Then Return
    If NodoPadre.MostrarComoPadre Then Items.Add(NodoPadre) Else NodoPadre.Contenedor = Me
    NodoPadre.Actualizar()
  End Sub

  Protected Overrides Sub OnDrop(e As DragEventArgs)
    MyBase.OnDrop(e)
    Dim bi = TryCast(e.Data.GetData(GetType(ICommonBusinessItem)), ICommonBusinessItem)
    If bi Is Nothing Then Return
    e.Handled = True
    ' The node dropped on is selected: the receiver reads the selection.
    Dim destino = Ancestros(TryCast(e.OriginalSource, DependencyObject)).OfType(Of Nodo).FirstOrDefault()
    If destino IsNot Nothing Then destino.IsSelected = True
    Ancestros(Me).OfType(Of IBusinessItemReceiver).FirstOrDefault()?.RecibirObjeto(bi)
  End Sub
End Class
End Namespace
