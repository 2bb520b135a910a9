' Stand-in for the maker's WPF framework: Comando, EnumItem and MultiPredicate (a report's filter).
' No WPF type here but in Comando's CanExecuteChanged accessors, through which WPF asks CanExecute again.
Namespace Sydadex.Wpf
Public Class Comando
  Implements ICommand

  Private ReadOnly _Accion As Action(Of Object), _Puede As Func(Of Boolean)
  Private _Cambios As EventHandler

  Public Sub New(accion As Action)
    Me.New(Nothing, accion, Nothing)
  End Sub

  Public Sub New(accion As Action, puede As Func(Of Boolean))
    Me.New(Nothing, accion, puede)
  End Sub

  Public Sub New(texto As String, accion As Action, puede As Func(Of Boolean))
    Me.New(Sub(p) accion(), puede, texto)
  End Sub

  Public Sub New(accion As Action(Of Object))
    Me.New(accion, Nothing, Nothing)
  End Sub

  Private Sub New(accion As Action(Of Object), puede As Func(Of Boolean), texto As String)
    _Accion = accion
    _Puede = puede
    Me.Texto = texto
  End Sub

  ' Caption and image (an ImageSource) in menus.
  Public ReadOnly Property Texto As String
  Public Property Icono As Object

  Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
    Return _Puede Is Nothing OrElse _Puede()
  End Function

  Friend Event Ejecutado As Action

  Public Sub Execute(parameter As Object) Implements ICommand.Execute
    _Accion(parameter)
    RaiseEvent Ejecutado()
  End Sub

  Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    AddHandler(value As EventHandler)
      _Cambios = CType([Delegate].Combine(_Cambios, value), EventHandler)
      AddHandler CommandManager.RequerySuggested, value
    End AddHandler
    RemoveHandler(value As EventHandler)
      _Cambios = CType([Delegate].Remove(_Cambios, value), EventHandler)
      RemoveHandler CommandManager.RequerySuggested, value
    End RemoveHandler
    RaiseEvent(sender As Object, e As EventArgs)
      _Cambios?.Invoke(sender, e)
    End RaiseEvent
  End Event

  Public Sub RaiseCanExecuteChanged()
    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
  End Sub
End Class

Public Class EnumItem(Of T)
  Public Sub New(value As T, caption As String)
    Me.Value = value
    Me.Caption = caption
  End Sub

  Public ReadOnly Property Value As T
  Public ReadOnly Property Caption As String

  Public Overrides Function ToString() As String
    Return Caption
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Return TypeOf obj Is EnumItem(Of T) AndAlso Equals(Value, CType(obj, EnumItem(Of T)).Value)
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return If(Value Is Nothing, 0, Value.GetHashCode())
  End Function
End Class

' A report's predicates. An edit (Predicados.Add, Remove) raises RequestUpdate; ReplacePredicates
' loads them from the model and raises none, as its callers rebuild the data themselves.
Public Class MultiPredicate
  Public Sub New()
    Predicados = New PredicateCollection(Me)
  End Sub

  Public Sub New(predicates As IEnumerable(Of PredicateBase))
    Me.New()
    Predicados.ReplacePredicates(predicates)
  End Sub

  Public Property Catalog As ICommonCatalog
  Public ReadOnly Property Predicados As PredicateCollection

  ' A copy of the predicates.
  Public ReadOnly Property Predicates As List(Of PredicateBase)
    Get
      Return Predicados.ToList()
    End Get
  End Property

  Public Event RequestUpdate As EventHandler
  ' Any change, loads too.
  Friend Event Cambiado As EventHandler

  Friend Sub OnCambio(editado As Boolean)
    RaiseEvent Cambiado(Me, EventArgs.Empty)
    If editado Then RaiseEvent RequestUpdate(Me, EventArgs.Empty)
  End Sub
End Class

Public Class PredicateCollection
  Inherits ObjectModel.ReadOnlyCollection(Of PredicateBase)

  Private ReadOnly _Owner As MultiPredicate

  Friend Sub New(owner As MultiPredicate)
    MyBase.New(New List(Of PredicateBase))
    _Owner = owner
  End Sub

  ' Nothing leaves none.
  Public Sub ReplacePredicates(predicates As IEnumerable(Of PredicateBase))
    Items.Clear()
    CType(Items, List(Of PredicateBase)).AddRange(predicates.EmptyIfNull())
    _Owner.OnCambio(False)
  End Sub

  Public Sub Add(predicate As PredicateBase)
    Items.Add(predicate)
    _Owner.OnCambio(True)
  End Sub

  Public Sub Remove(predicate As PredicateBase)
    If Items.Remove(predicate) Then _Owner.OnCambio(True)
  End Sub
End Class
End Namespace
