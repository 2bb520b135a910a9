' Stand-in for the maker's framework (Sydadex): base classes, the exception type and the user
' interaction that the program's user interface plugs into.
Imports System.ComponentModel

Namespace Sydadex.Common
Public Class NotifyPropertyChanged
  Implements INotifyPropertyChanged
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub RaisePropertyChanged(name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub
End Class

Public Class SydadexException
  Inherits Exception
  Public Sub New(message As String)
    MyBase.New(message)
  End Sub
End Class

Public Enum QuestionResult
  Si
  No
  Cancelar
End Enum

''' <summary>What a user interface plugs into UserInteraction.</summary>
Public Interface IUserInteractionUI
  Sub Show(message As String, warning As Boolean)
  Function Ask(message As String) As QuestionResult
  Function AskValue(prompt As String, value As String) As String
End Interface

''' <summary>Messages and questions go to UI when one is plugged in, else to the console.</summary>
Public NotInheritable Class UserInteraction
  Public Shared Property UI As IUserInteractionUI

  Public Shared Sub Box(message As String)
    If UI Is Nothing Then Console.WriteLine(message) Else UI.Show(message, False)
  End Sub

  Public Shared Sub BoxWarning(message As String)
    If UI Is Nothing Then Console.Error.WriteLine(message) Else UI.Show(message, True)
  End Sub

  ''' <summary>Yes, no or cancel. Without a user interface nobody can answer: cancel.</summary>
  Public Shared Function PreguntaCancelable(message As String) As QuestionResult
    If UI IsNot Nothing Then Return UI.Ask(message)
    Console.WriteLine(message)
    Return QuestionResult.Cancelar
  End Function

  ''' <summary>Asks for a value; without a user interface the current value stays.</summary>
  Public Shared Function AskValue(prompt As String, value As String) As String
    Return If(UI Is Nothing, value, UI.AskValue(prompt, value))
  End Function
End Class

''' <summary>The name a type is written under.</summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class SDLAttribute
  Inherits Attribute
  Public ReadOnly Property Name As String
  Public Sub New(name As String)
    Me.Name = name
  End Sub
End Class

''' <summary>An earlier name of a type, still read.</summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
Public Class ObsoleteNameAttribute
  Inherits Attribute
  Public ReadOnly Property Name As String
  Public Sub New(name As String)
    Me.Name = name
  End Sub
End Class

''' <summary>A property that is neither written nor read.</summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class NoSerializeAttribute
  Inherits Attribute
End Class
End Namespace
