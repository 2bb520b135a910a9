' Stand-in for the maker's framework (Sydadex): the job engine's actions. An action runs its
' sub-actions in order; SendMailAction mails through System.Net.Mail, set up by the program's
' .config (a pickup folder or a mail server).
Imports System.Net.Mail
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common
Public Class EngineContext
End Class

Public MustInherit Class EngineAction
  Public Overridable Sub Invoke(engine As EngineContext)
    SubActions().Execute(engine)
  End Sub

  Protected Overridable Function CreateActions() As IEnumerable(Of EngineAction)
    Return {}
  End Function

  Protected Function SubActions() As IEnumerable(Of EngineAction)
    Return CreateActions().ToList()
  End Function
End Class

Public Module EngineExtensions
  <Extension>
  Public Sub Execute(actions As IEnumerable(Of EngineAction), engine As EngineContext)
    For Each action In actions
      action.Invoke(engine)
    Next
  End Sub

  ''' <summary>A plain-text expression: its value is its text.</summary>
  <Extension>
  Public Function ToExpression(text As String) As String
    Return text
  End Function
End Module

Public Class TaskAction
  Inherits EngineAction

  Private ReadOnly _Task As Action(Of EngineContext)

  ' The name is the task's caption in a job engine that lists its steps; none does here.
  Public Sub New(task As Action(Of EngineContext), name As String)
    _Task = task
  End Sub

  Public Overrides Sub Invoke(engine As EngineContext)
    _Task(engine)
  End Sub
End Class

<SDL("SEND MAIL")>
Public Class SendMailAction
  Inherits EngineAction

  Public Property ToAddresses As IEnumerable(Of String)
  Public Property Subject As String
  Public Property Content As String
  Public Property Attachments As FileInfo()

  Public Overrides Sub Invoke(engine As EngineContext)
    Dim settings = TryCast(Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
    Using message As New MailMessage()
      If message.From Is Nothing Then message.From = New MailAddress(If(settings?.From, Environment.UserName & "@localhost"))
      For Each address In ToAddresses.EmptyIfNull().SelectMany(Function(a) a.Split(";"c)).Where(Function(a) Not String.IsNullOrWhiteSpace(a))
        message.To.Add(address.Trim())
      Next
      message.Subject = Subject
      message.Body = If(Content, "")
      For Each file In If(Attachments, {})
        message.Attachments.Add(New Attachment(file.FullName))
      Next
      Using client As New SmtpClient()
        If settings?.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
          ' Taken from the .config here, as not every runtime does; a relative folder is the program's.
          client.DeliveryMethod = settings.DeliveryMethod
          client.PickupDirectoryLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
          Directory.CreateDirectory(client.PickupDirectoryLocation)
        End If
        client.Send(message)
      End Using
    End Using
  End Sub
End Class
End Namespace
