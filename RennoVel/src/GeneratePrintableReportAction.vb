' Engine action that exports a printable report file to PDF, text, CSV, XLSX or HTML and can mail
' the result. Invoke checks the source file and defaults the output directory to the temporary
' directory. It then runs the sub-actions built by CreateActions: a task that calls
' GenerateReport, followed by a mail action when SendMail is set. Both steps compute their path
' through OutputFile, so the mail attaches the file that the export wrote.
Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql
Imports RennoVel.View
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI

<SDL("GENERATE PRINTABLE REPORT")>
<CategoryAttribute("Ejecución")>
Public Class GeneratePrintableReportAction
    Inherits EngineAction

    Public Property SourceFile As FileInfo
    Public Property OutputDirectory As DirectoryInfo
    Public Property Name As String
    Public Property Extension As FileExtensions = FileExtensions.PDF
    Public Property AttachTimestamp As Boolean

    Public Property SendMail As Boolean
    Public Property Subject As String
    Public Property ToAdresses As IEnumerable(Of String)
    Public Property Content As String

    ''' <summary>
    ''' Captured once when the action is created, so every read of OutputFile in one run gets the
    ''' same timestamp and the export and the mail agree on the file name.
    ''' </summary>
    Private ReadOnly _CurrentDate As Date = Date.Now

    Public ReadOnly Property CurrentDate As Date
        Get
            Return _CurrentDate
        End Get
    End Property

    Public ReadOnly Property OutputFile As FileInfo
        Get
            Dim outputDir = OutputDirectory.IfIsNull(SydadexDirectories.TempDirectory)
            ' An empty or missing Name falls back to the source file's name, so a source named
            ' Sales with AttachTimestamp set gives Sales, a space and the date text, plus the
            ' extension.
            Dim fileName As String = Me.Name.NullIfEmpty().IfIsNull(SourceFile.NameWithoutExtension)
            If AttachTimestamp Then fileName &= " " & CurrentDate.IsoDateForFilename
            Return outputDir.Combine(fileName, Extension)
        End Get
    End Property

    Public Overrides Sub Invoke(engine As EngineContext)
        If SourceFile Is Nothing Then Throw New SydadexException(String.Format(Language.Literals.TheParameterParameterHasNotBeenDefined, "SourceFile"))
        If OutputDirectory Is Nothing Then OutputDirectory = SydadexDirectories.TempDirectory
        SubActions().Execute(engine)
    End Sub

    Private Sub GenerateReport(engine As EngineContext)
        Dim printable = PrintableReport.Open(SourceFile.ToFileLocation())
        ' Layout and data are both loaded, and the export goes to memory first, so an unsupported
        ' format throws before the output directory or file is touched.
        Using dxReport As XtraReport = printable.CreateXtraReport(True, True), ms As New MemoryStream()
            Select Case Extension
                Case FileExtensions.PDF
                    dxReport.ExportToPdf(ms, printable.GeneratePDFExportOptions)
                Case FileExtensions.TXT
                    dxReport.ExportToText(ms, New TextExportOptions With {.Encoding = System.Text.Encoding.UTF8})
                Case FileExtensions.CSV
                    dxReport.ExportToCsv(ms, New CsvExportOptions With {.Encoding = System.Text.Encoding.UTF8})
                Case FileExtensions.XLSX
                    dxReport.ExportToXlsx(ms)
                Case FileExtensions.HTML
                    dxReport.ExportToHtml(ms)
                Case Else
                    Throw New NotImplementedException(Language.Literals.NotImplementedFormat)
            End Select
            ms.Position = 0
            OutputFile.Directory.CreateIfNotExists()
            OutputFile.WriteBytes(ms.ToByteArray())
        End Using
    End Sub

    Public Overrides Function ToString() As String
        Return Language.Literals.GeneratePrintableReport
    End Function

    Protected Overrides Iterator Function CreateActions() As IEnumerable(Of EngineAction)
        Yield New TaskAction(AddressOf GenerateReport, Language.Literals.GenerateReport)
        If SendMail Then Yield New SendMailAction With {.ToAddresses = ToAdresses, .Subject = Subject.ToExpression, .Content = Content.ToExpression, .Attachments = {OutputFile}}
    End Function

End Class
