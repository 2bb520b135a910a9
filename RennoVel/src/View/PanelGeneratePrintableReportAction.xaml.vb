' Edits one GeneratePrintableReportAction for a given PrintableReport, lets the user start a new
' one, open or save it as a file, and run it. The constructor builds a default action from the
' report and binds it through SetAction, which also stores a serialized snapshot. HasChanges
' compares the current serialization with that snapshot. New and Open go first through
' CanCloseCurrentFile, which may prompt the user and save. Save and SaveAs copy the bound model
' into Action with ViewModelClon.SaveModel before writing, then refresh the snapshot; Execute does
' the same copy, rebinds to a clone and shows the run dialog.
Imports Sydadex.Rep.Models
Imports Sydadex.Sql
Imports Sydadex.Wpf.Paneles
Imports System.ComponentModel
Imports Sydadex.Common
Imports Sydadex.Rep
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports Sydadex.Wpf
Imports System.IO

Namespace View
Public Class PanelGeneratePrintableReportAction
    Inherits PanelBase

    ''' <summary>
    ''' The ';' shown here is the separator that OnToAddressesTextChanged turns typed commas into.
    ''' </summary>
    Public ReadOnly Property RecipientsToolTip As String =
        String.Format(Sydadex.Common.Language.Literals.YouCanDefineMultipleRecipientsBySeparatingThemWithParameter, ";".EntrecomillaSimple)

    <ModelProperty> Public Property SourceFile As FileInfo
    <ModelProperty> Public Property OutputDirectory As DirectoryInfo
    <ModelProperty> Public Property Name As String
    <ModelProperty> Public Property Extension As FileExtensions
    <ModelProperty> Public Property AttachTimestamp As Boolean
    <ModelProperty> Public Property SendMail As Boolean
    <ModelProperty> Public Property Subject As String
    <ModelProperty> Public Property ToAdresses As IEnumerable(Of String)

    ''' <summary>
    ''' Reads and writes the current Action directly, so after SetAction or ResetAction it refers to
    ''' the new action object.
    ''' </summary>
    Public Property MailContent As String
        Get
            Return Action.Content
        End Get
        Set(value As String)
            Action.Content = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by Open and SaveAs. While it is Nothing, Save falls back to SaveAs and the save
    ''' prompt names no file.
    ''' </summary>
    Private OpenedActionFile As FileInfo
    Public ReadOnly Property JobFilePath As String
        Get
            Return OpenedActionFile?.FullName
        End Get
    End Property

    Private Action As GeneratePrintableReportAction
    Private SerializedActionWithoutChanges As String
    Public ReadOnly Property HasChanges As Boolean
        Get
            ' Dirty tracking compares the serialized text of the current action with the snapshot
            ' taken in SetAction and on each save, so any field that serializes differently counts
            ' as a change.
            Return Action.SydadexSerialize <> SerializedActionWithoutChanges
        End Get
    End Property

#Region "ExtensionIcons"

    ''' <summary>
    ''' Filled once in the constructor with the five export formats offered, each labelled with its
    ''' enum name in upper case.
    ''' </summary>
    Private _AvailableExtensions As IEnumerable(Of EnumItem(Of FileExtensions))

    Public ReadOnly Property AvailableExtensions As IEnumerable(Of EnumItem(Of FileExtensions))
        Get
            Return _AvailableExtensions
        End Get
    End Property

#End Region

    Private ReadOnly OriginalPrintableReport As PrintableReport

    ''' <summary>
    ''' OriginalPrintableReport must be assigned before SetAction(NewDefaultAction), because
    ''' NewDefaultAction reads it.
    ''' </summary>
    Private Sub New(printableReport As PrintableReport)
        MyBase.New(Sydadex.Common.Language.Literals.GenerateJob)
        InitializeComponent()
        Me.OriginalPrintableReport = printableReport

        _AvailableExtensions = {
            New EnumItem(Of FileExtensions)(FileExtensions.Word_docx, FileExtensions.Word_docx.ToString.ToUpper),
            New EnumItem(Of FileExtensions)(FileExtensions.Excel_xlsx, FileExtensions.Excel_xlsx.ToString.ToUpper),
            New EnumItem(Of FileExtensions)(FileExtensions.PDF, FileExtensions.PDF.ToString.ToUpper),
            New EnumItem(Of FileExtensions)(FileExtensions.Text, FileExtensions.Text.ToString.ToUpper),
            New EnumItem(Of FileExtensions)(FileExtensions.Html, FileExtensions.Html.ToString.ToUpper)
        }

        SetAction(NewDefaultAction)

        Me.StartSize = New Windows.Size(500, Me.MinHeight)
        Me.IsHeightSizable = False
        MostrarBtnAceptar = False
        MostrarBtnCancelar = False
    End Sub

    ''' <summary>
    ''' Name takes ExportOptions.DocumentName over FileName unless it is null or empty. For example,
    ''' FileName "Sales" with DocumentName "" gives "Sales". OutputDirectory falls back to My
    ''' Documents, and SourceFile is set only when the save location is a FileInfoLocation.
    ''' </summary>
    Private Function NewDefaultAction() As GeneratePrintableReportAction
        Dim action As New GeneratePrintableReportAction

        If OriginalPrintableReport.SaveLocation IsNot Nothing AndAlso
            TypeOf OriginalPrintableReport.SaveLocation Is FileInfoLocation Then
            action.SourceFile = OriginalPrintableReport.SaveLocation.Cast(Of FileInfoLocation).File
        End If

        action.Name = OriginalPrintableReport.FileName

        If OriginalPrintableReport.ExportOptions IsNot Nothing Then
            action.Name = OriginalPrintableReport.ExportOptions.DocumentName
            action.OutputDirectory = OriginalPrintableReport.ExportOptions.ExportDirectory
        End If
        If action.Name.IsNullOrEmpty Then action.Name = OriginalPrintableReport.FileName
        If action.OutputDirectory Is Nothing Then action.OutputDirectory = Environment.SpecialFolder.MyDocuments.ToDirectoryInfo

        Return action
    End Function

#Region "new"

    Public ReadOnly Property NewCommand As New Comando(AddressOf NewJob)

    Private Sub NewJob()
        If CanCloseCurrentFile() Then
            SetAction(NewDefaultAction)
        End If
    End Sub


#End Region

#Region "Abrir Salvar"

    ''' <summary>
    ''' AndAlso binds tighter than OrElse. The result is True with no changes, on No, or on Yes with
    ''' a successful save; Cancel or a cancelled SaveAs dialog gives False, so the caller keeps the
    ''' current action.
    ''' </summary>
    Private Function CanCloseCurrentFile() As Boolean
        If HasChanges Then
            Dim respuesta As QuestionResult
            If OpenedActionFile Is Nothing Then
                respuesta = UserInteraction.PreguntaCancelable(Sydadex.Common.Language.Literals.AskSaveChanges)
            Else
                respuesta = UserInteraction.PreguntaCancelable(String.Format(Sydadex.Common.Language.Literals.AskSaveChangesOfParameterBetweenQuotes, OpenedActionFile.FullName))
            End If
            Return respuesta = QuestionResult.No OrElse
                respuesta = QuestionResult.Si AndAlso Save()
        End If
        Return True
    End Function

    Public ReadOnly Property OpenCommand As New Comando(AddressOf Open)

    Private Sub Open()
        If CanCloseCurrentFile() Then
            Dim fi As FileInfo = OpenFileDialog.SelectFile(New OpenFileDialogOptions With {.Extensions = {FileExtensions.SydadexAction}})
            If fi.IsNotNullAndExists Then
                ' Deserialized as Object so that a file holding another action type can be
                ' reported with a warning.
                Dim obj = fi.TrySydadexDeserialize(Of Object)
                If TypeOf obj Is GeneratePrintableReportAction Then
                    ' The file is recorded before SetAction, so later saves go back to it.
                    OpenedActionFile = fi
                    SetAction(obj)
                Else
                    UserInteraction.BoxWarning(String.Format(Sydadex.Common.Language.Literals.TheActionIsNotOfTypeParameterBetweenQuotes, GetType(GeneratePrintableReportAction).Name))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enabled only while HasChanges is True, as is SaveCommand.
    ''' </summary>
    Public ReadOnly Property SaveAsCommand As New Comando(AddressOf SaveAs, Function() HasChanges)

    Private Function SaveAs() As Boolean
        Dim fi As FileInfo = SaveFileDialog.SelectFile(FileExtensions.SydadexAction)
        If fi IsNot Nothing Then
            ' Pending values of the bound model are written into Action first, so the file and the
            ' new snapshot include them.
            ViewModelClon.SaveModel()
            fi.WriteText(Action.SydadexSerialize)
            ' Refreshing the snapshot after writing makes HasChanges False until the next edit.
            SerializedActionWithoutChanges = Action.SydadexSerialize
            OpenedActionFile = fi
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property SaveCommand As New Comando(AddressOf Save, Function() HasChanges)

    ''' <summary>
    ''' With no opened file, SaveAs decides the result, so a cancelled dialog reaches
    ''' CanCloseCurrentFile as False.
    ''' </summary>
    Private Function Save() As Boolean
        If OpenedActionFile IsNot Nothing Then
            ViewModelClon.SaveModel()
            OpenedActionFile.WriteText(Action.SydadexSerialize)
            SerializedActionWithoutChanges = Action.SydadexSerialize
        Else
            Return SaveAs()
        End If
        Return True
    End Function

#End Region

    Private Sub SetAction(action As GeneratePrintableReportAction)
        Me.Action = action
        ' The snapshot is taken before binding, so a freshly set action starts with HasChanges
        ' False.
        SerializedActionWithoutChanges = action.SydadexSerialize
        EstablecerViewModel(Me.Action, True)
    End Sub
    Private Sub ResetAction()
        ' The clone keeps the snapshot of the action it replaces, so unsaved edits stay changes.
        Dim baseline = SerializedActionWithoutChanges
        SetAction(Action.SydadexClone)
        SerializedActionWithoutChanges = baseline
        ' Lets bindings read their values again from the new clone.
        ViewModelClon.NotifySomePropertiesMightHaveChanged()
    End Sub

#Region "Execute"

    Public ReadOnly Property ExecuteCommand As New Comando(AddressOf Execute)

    Private Sub Execute()
        ViewModelClon.SaveModel()
        ' Rebinds the panel to a fresh clone. The snapshot stays, so edits that are not saved
        ' still ask to be saved after a run.
        ResetAction()
        ' Each run gets a new EngineContext.
        PanelEjecucion.ShowDialog(Action, New EngineContext, False)
    End Sub

#End Region
    Public Shared Function Show(pr As PrintableReport) As Boolean
        Return VentanaBase.MostrarVentana(New PanelGeneratePrintableReportAction(pr))
    End Function

    ''' <summary>
    ''' Replaces commas with semicolons in text that is typed or pasted into the recipients box. For
    ''' each change that adds text, it selects the added range, swaps the commas and puts the caret
    ''' at the end of that range. Pasting "a@x,b@y" at offset 0 gives "a@x;b@y" with the caret at 7.
    ''' The swap keeps the length, so the offsets of later changes stay valid.
    ''' </summary>
    Private Sub OnToAddressesTextChanged(sender As Object, e As TextChangedEventArgs)
        Dim toAddresses = DirectCast(sender, TextBox)
        Using toAddresses.DeclareChangeBlock()
            For Each c In e.Changes
                If c.AddedLength Then
                    toAddresses.Select(c.Offset, c.AddedLength)
                    If toAddresses.SelectedText.Contains(",") Then
                        toAddresses.SelectedText = toAddresses.SelectedText.Replace(",", ";")
                    End If
                    toAddresses.Select(c.Offset + c.AddedLength, 0)
                End If
            Next
        End Using
    End Sub

End Class
End Namespace
