' Stand-in for DevExpress WPF ribbon and bars: a ribbon as a plain tab control of pages, buttons that
' raise ItemClick, and the action that puts an item into a page (the real library can't be had here).
Imports System.Windows.Markup
Imports DevExpress.Xpf.Ribbon

Namespace DevExpress.Xpf.Ribbon

Public Delegate Sub RibbonPropertyChangedEventHandler(sender As Object, e As RibbonPropertyChangedEventArgs)

Public Class RibbonPropertyChangedEventArgs
  Inherits EventArgs

  Public Sub New(newValue As Object)
    Me.NewValue = newValue
  End Sub

  Public ReadOnly Property NewValue As Object
End Class

''' <summary>A ribbon: one tab per page. Handlers of SelectedPageChanged run in the order they were added.</summary>
Public Class RibbonControl
  Inherits TabControl

  Public Event SelectedPageChanged As RibbonPropertyChangedEventHandler

  Public ReadOnly Property Pages As IEnumerable(Of RibbonPage)
    Get
      Return Items.OfType(Of RibbonPage)()
    End Get
  End Property

  Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
    MyBase.OnSelectionChanged(e)
    RaiseEvent SelectedPageChanged(Me, New RibbonPropertyChangedEventArgs(e.AddedItems.OfType(Of RibbonPage).FirstOrDefault()))
  End Sub
End Class

''' <summary>A page of the ribbon: a tab with a row of items.</summary>
Public Class RibbonPage
  Inherits TabItem

  Private ReadOnly _panel As New WrapPanel With {.Margin = New Thickness(2)}

  Public Sub New()
    Content = _panel
  End Sub

  Public ReadOnly Property Items As UIElementCollection
    Get
      Return _panel.Children
    End Get
  End Property
End Class

End Namespace

Namespace DevExpress.Xpf.Bars

Public Interface IControllerAction
  Sub Execute(context As Object)
End Interface

Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

Public Class ItemClickEventArgs
  Inherits EventArgs
End Class

''' <summary>A ribbon button: a click runs its Command and raises ItemClick.</summary>
Public Class BarButtonItem
  Inherits Button

  Public Event ItemClick As ItemClickEventHandler

  Public Sub New()
    Margin = New Thickness(2)
    Padding = New Thickness(8, 2, 8, 2)
  End Sub

  Protected Overrides Sub OnClick()
    MyBase.OnClick()
    RaiseEvent ItemClick(Me, New ItemClickEventArgs())
  End Sub
End Class

''' <summary>Puts Item into the ribbon page named PageName, once. The ribbon is the context when it
''' is one, else the designer's ribbon, given when the action joins its RibbonCustomizationActions.</summary>
<ContentProperty("Item")>
Public Class InsertRibbonPageItemAction
  Implements IControllerAction

  Friend Ribbon As RibbonControl

  Public Property PageName As String
  Public Property Item As UIElement

  Public Sub Execute(context As Object) Implements IControllerAction.Execute
    Dim page = If(TryCast(context, RibbonControl), Ribbon)?.Pages.FirstOrDefault(Function(p) p.Name = PageName)
    If page Is Nothing Then Throw New InvalidOperationException($"There is no ribbon page named '{PageName}'.")
    If Not page.Items.Contains(Item) Then page.Items.Add(Item)
  End Sub
End Class

End Namespace
