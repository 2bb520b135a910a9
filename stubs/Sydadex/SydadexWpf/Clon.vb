' Stand-in for the maker's WPF framework: Clon, the DataContext that panels bind to, and
' ViewModelClon with ModelProperty (panel properties that stand for a model's).
Imports System.Dynamic
Imports System.Reflection

Namespace Sydadex.Wpf
<AttributeUsage(AttributeTargets.Property)>
Public Class ModelPropertyAttribute
  Inherits Attribute
End Class

' The target's public properties as dynamic members for binding. Setting one writes the target
' and raises PropertyChanged for all, as others may depend on it.
Public Class Clon
  Inherits DynamicObject
  Implements INotifyPropertyChanged

  Protected ReadOnly Target As Object

  Public Sub New(target As Object)
    Me.Target = target
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub NotificarTodo()
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
  End Sub

  ' What a command of the target changes is shown once it has run.
  Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
    If Not Leer(binder.Name, result) Then Return False
    Dim cmd = TryCast(result, Comando)
    If cmd IsNot Nothing Then
      RemoveHandler cmd.Ejecutado, AddressOf NotificarTodo
      AddHandler cmd.Ejecutado, AddressOf NotificarTodo
    End If
    Return True
  End Function

  Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
    If Not Escribir(binder.Name, value) Then Return False
    NotificarTodo()
    Return True
  End Function

  Protected Overridable Function Leer(name As String, ByRef result As Object) As Boolean
    Dim p = Propiedad(Target, name)
    result = p?.GetValue(Target)
    Return p IsNot Nothing
  End Function

  Protected Overridable Function Escribir(name As String, value As Object) As Boolean
    Return EscribirEn(Target, name, value)
  End Function

  ' The most derived one when one hides another.
  Protected Shared Function Propiedad(o As Object, name As String) As PropertyInfo
    Return o?.GetType().GetProperties().FirstOrDefault(Function(p) p.Name = name AndAlso p.GetIndexParameters().Length = 0)
  End Function

  ' Converts the value (text, say) to the property's type.
  Protected Shared Function EscribirEn(o As Object, name As String, value As Object) As Boolean
    Dim p = Propiedad(o, name)
    If p Is Nothing OrElse Not p.CanWrite Then Return False
    Dim conv = TypeDescriptor.GetConverter(If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
    If value IsNot Nothing AndAlso Not p.PropertyType.IsInstanceOfType(value) AndAlso conv.CanConvertFrom(value.GetType()) Then value = conv.ConvertFrom(value)
    p.SetValue(o, value)
    Return True
  End Function
End Class

' The panel's properties marked ModelProperty read and write the model's property of that name,
' the others the panel's. An edit goes to the model at once.
Public Class ViewModelClon
  Inherits Clon

  Private ReadOnly _Modelo As Object

  Public Sub New(panel As Object, model As Object)
    MyBase.New(panel)
    _Modelo = model
  End Sub

  Private Function DelModelo(name As String) As Boolean
    Return If(Propiedad(Target, name)?.IsDefined(GetType(ModelPropertyAttribute), True), False)
  End Function

  Protected Overrides Function Leer(name As String, ByRef result As Object) As Boolean
    If Not DelModelo(name) Then Return MyBase.Leer(name, result)
    result = Propiedad(_Modelo, name)?.GetValue(_Modelo)
    Return True
  End Function

  Protected Overrides Function Escribir(name As String, value As Object) As Boolean
    If Not DelModelo(name) Then Return MyBase.Escribir(name, value)
    Return EscribirEn(_Modelo, name, value)
  End Function

  ' The model has every edit already.
  Public Sub SaveModel()
  End Sub

  Public Sub NotifySomePropertiesMightHaveChanged()
    NotificarTodo()
  End Sub
End Class
End Namespace
