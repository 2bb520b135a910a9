' Stand-in for the maker's WPF framework: a plain editor of a MultiPredicate (a report's filter):
' its predicates in a list, a row to add one on a catalog column, a button to remove one.
Namespace Sydadex.Wpf
Public Class MultiPredicateEditor
  Inherits UserControl

  Public Shared ReadOnly MultiPredicateProperty As DependencyProperty = DependencyProperty.Register("MultiPredicate", GetType(MultiPredicate), GetType(MultiPredicateEditor),
    New PropertyMetadata(Nothing, AddressOf OnMultiPredicateChanged))

  Private ReadOnly _Lista As New ListBox With {.MinHeight = 40}

  Public Sub New()
    Dim columna As New ComboBox With {.MinWidth = 140}
    Dim operador As New ComboBox With {.ItemsSource = [Enum].GetValues(GetType(PredicateOperator)), .SelectedIndex = 0}
    Dim valor As New TextBox With {.MinWidth = 100}
    Dim agregar As New Button With {.Content = " + "}, quitar As New Button With {.Content = " - "}
    Dim fila As New StackPanel With {.Orientation = Orientation.Horizontal}
    For Each c As Control In {columna, operador, valor, agregar, quitar}
      c.Margin = New Thickness(2)
      fila.Children.Add(c)
    Next
    Content = Acoplar(fila, Dock.Top, _Lista)
    ' Read when the list opens: the catalog may have changed.
    AddHandler columna.DropDownOpened, Sub() columna.ItemsSource = MultiPredicate?.Catalog?.BusinessItems.SelectMany(Function(t) t.Children.EmptyIfNull()).Select(Function(x) x.Id).ToList()
    AddHandler agregar.Click, Sub() If columna.SelectedItem IsNot Nothing Then MultiPredicate?.Predicados.Add(New PredicateBase With {.Column = columna.SelectedItem, .Operator = operador.SelectedItem, .Value = valor.Text})
    AddHandler quitar.Click, Sub() If _Lista.SelectedItem IsNot Nothing Then MultiPredicate?.Predicados.Remove(_Lista.SelectedItem)
  End Sub

  Public Property MultiPredicate As MultiPredicate
    Get
      Return GetValue(MultiPredicateProperty)
    End Get
    Set(value As MultiPredicate)
      SetValue(MultiPredicateProperty, value)
    End Set
  End Property

  Private Shared Sub OnMultiPredicateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim editor = CType(d, MultiPredicateEditor)
    If e.OldValue IsNot Nothing Then RemoveHandler CType(e.OldValue, MultiPredicate).Cambiado, AddressOf editor.Mostrar
    If e.NewValue IsNot Nothing Then AddHandler CType(e.NewValue, MultiPredicate).Cambiado, AddressOf editor.Mostrar
    editor.Mostrar(Nothing, Nothing)
  End Sub

  Private Sub Mostrar(sender As Object, e As EventArgs)
    _Lista.ItemsSource = MultiPredicate?.Predicates
  End Sub
End Class
End Namespace
