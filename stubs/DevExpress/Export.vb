' Stand-in for DevExpress reporting's exports and their options (the real library can't be had here):
' PDF, text, CSV, XLSX and HTML of the report's title and the rows of its data member table, each a
' small file written by hand. No WPF: this part runs under Mono.
Imports System.IO.Compression
Imports System.Security
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.XtraPrinting

Namespace DevExpress.XtraPrinting

Public Class PdfExportOptions
  Public ReadOnly Property DocumentOptions As New PdfDocumentOptions
End Class

''' <summary>The PDF's Info dictionary.</summary>
Public Class PdfDocumentOptions
  Public Property Title As String
  Public Property Author As String
  Public Property Subject As String
  Public Property Keywords As String
End Class

Public Class TextExportOptions
  Public Property Encoding As Encoding = System.Text.Encoding.UTF8
End Class

Public Class CsvExportOptions
  Public Property Encoding As Encoding = System.Text.Encoding.UTF8
End Class

End Namespace

Namespace DevExpress.XtraReports.UI

Partial Public Class XtraReport

  ''' <summary>The DataMember table (else the first) of the DataSet that DataSource is or holds; Nothing without data.</summary>
  Friend Function ReportTable() As DataTable
    Dim ds = TryCast(If(TryCast(DataSource, ObjectDataSource)?.DataSource, DataSource), DataSet)
    If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return Nothing
    Return If(String.IsNullOrEmpty(DataMember), ds.Tables(0), ds.Tables(DataMember))
  End Function

  ''' <summary>The title, if any, then the header row and the data rows, as text.</summary>
  Private Function Lines(Optional withTitle As Boolean = True) As List(Of String())
    ' Every export here writes only these rows, the title and the raw data member table, unlike
    ' DevExpress, which exports the built document with its bands, labels and formatting.
    Dim rows As New List(Of String())
    If withTitle AndAlso Not String.IsNullOrEmpty(DisplayName) Then rows.Add({DisplayName})
    Dim t = ReportTable()
    If t Is Nothing Then Return rows
    rows.Add(t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
    For Each r As DataRow In t.Rows
      rows.Add(r.ItemArray.Select(Function(v) Convert.ToString(v, CultureInfo.CurrentCulture)).ToArray())
    Next
    Return rows
  End Function

  Public Sub ExportToText(stream As Stream, options As TextExportOptions)
    WriteText(stream, options?.Encoding, Lines().Select(Function(r) String.Join(vbTab, r)))
  End Sub

  Public Sub ExportToCsv(stream As Stream, options As CsvExportOptions)
    WriteText(stream, options?.Encoding, Lines().Select(Function(r) String.Join(",", r.Select(
      Function(s) If(s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, s, """" & s.Replace("""", """""") & """")))))
  End Sub

  Public Sub ExportToHtml(stream As Stream)
    Dim enc = Function(s As String) Net.WebUtility.HtmlEncode(s)
    Dim rows = Lines(False).Select(Function(r, i) "<tr>" & String.Concat(r.Select(Function(c) If(i = 0, $"<th>{enc(c)}</th>", $"<td>{enc(c)}</td>"))) & "</tr>")
    WriteText(stream, New UTF8Encoding(False), {"<!DOCTYPE html>",
      $"<html><head><meta charset=""utf-8""><title>{enc(DisplayName)}</title></head><body><h1>{enc(DisplayName)}</h1>",
      "<table border=""1"">", String.Join(vbCrLf, rows), "</table></body></html>"})
  End Sub

  Private Shared Sub WriteText(stream As Stream, enc As Encoding, text As IEnumerable(Of String))
    Using w As New StreamWriter(stream, If(enc, System.Text.Encoding.UTF8), 4096, True)
      For Each l In text
        w.Write(l & vbCrLf)
      Next
    End Using
  End Sub

  ''' <summary>A workbook of one sheet with inline strings.</summary>
  Public Sub ExportToXlsx(stream As Stream)
    Const head = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>", ns = "http://schemas.openxmlformats.org/"
    Dim col = Function(j As Integer) If(j >= 26, ChrW(64 + j \ 26), "") & ChrW(65 + j Mod 26)
    Dim sheet = String.Concat(Lines().Select(Function(r, i) $"<row r=""{i + 1}"">" & String.Concat(r.Select(Function(c, j) _
      $"<c r=""{col(j)}{i + 1}"" t=""inlineStr""><is><t xml:space=""preserve"">{SecurityElement.Escape(c)}</t></is></c>")) & "</row>"))
    Dim parts As New Dictionary(Of String, String) From {
      {"[Content_Types].xml", $"<Types xmlns=""{ns}package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
        "<Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" &
        "<Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
      {"_rels/.rels", $"<Relationships xmlns=""{ns}package/2006/relationships""><Relationship Id=""rId1"" Type=""{ns}officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
      {"xl/workbook.xml", $"<workbook xmlns=""{ns}spreadsheetml/2006/main"" xmlns:r=""{ns}officeDocument/2006/relationships""><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
      {"xl/_rels/workbook.xml.rels", $"<Relationships xmlns=""{ns}package/2006/relationships""><Relationship Id=""rId1"" Type=""{ns}officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
      {"xl/worksheets/sheet1.xml", $"<worksheet xmlns=""{ns}spreadsheetml/2006/main""><sheetData>{sheet}</sheetData></worksheet>"}}
    Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)
      For Each p In parts
        Using w As New StreamWriter(zip.CreateEntry(p.Key).Open(), New UTF8Encoding(False))
          w.Write(head & p.Value)
        End Using
      Next
    End Using
  End Sub

  Public Sub ExportToPdf(path As String, options As PdfExportOptions)
    Using f As New FileStream(path, FileMode.Create)
      ExportToPdf(f, options)
    End Using
  End Sub

  ''' <summary>An uncompressed PDF 1.4 with pages of the report's size: one Helvetica line per row.</summary>
  Public Sub ExportToPdf(stream As Stream, options As PdfExportOptions)
    Dim pt = If(_unit = ReportUnit.TenthsOfAMillimeter, 72 / 254, 72 / 100), f = CultureInfo.InvariantCulture
    Dim esc = Function(s As String) s.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")
    Dim perPage = Math.Max(1, CInt(Math.Floor((PageHeight - Margins.Top - Margins.Bottom) * pt / 14)))
    Dim all = Lines().Select(Function(r) String.Join("   ", r)).ToList()
    If all.Count = 0 Then all.Add("")
    Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", Nothing,
      "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
    Dim o = If(options?.DocumentOptions, New PdfDocumentOptions)
    objects.Add("<< " & String.Concat({("Title", o.Title), ("Author", o.Author), ("Subject", o.Subject), ("Keywords", o.Keywords)}.
      Where(Function(e) Not String.IsNullOrEmpty(e.Item2)).Select(Function(e) $"/{e.Item1} ({esc(e.Item2)}) ")) & ">>")
    Dim kids As New List(Of String)
    For first = 0 To all.Count - 1 Step perPage
      Dim content = String.Format(f, "BT /F1 10 Tf 14 TL {0:0.##} {1:0.##} Td", Margins.Left * pt, (PageHeight - Margins.Top) * pt) & vbLf &
        String.Concat(all.Skip(first).Take(perPage).Select(Function(l) $"({esc(l)}) '" & vbLf)) & "ET" & vbLf
      kids.Add($"{objects.Count + 1} 0 R")
      objects.Add(String.Format(f, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>",
        PageWidth * pt, PageHeight * pt, objects.Count + 2))
      objects.Add($"<< /Length {content.Length} >>" & vbLf & "stream" & vbLf & content & "endstream")
    Next
    objects(1) = $"<< /Type /Pages /Kids [{String.Join(" ", kids)}] /Count {kids.Count} >>"

    Dim pdf As New MemoryStream
    Dim write = Sub(s As String) ' Latin-1 bytes, as WinAnsi text
                  Dim b = s.Select(Function(c) CByte(If(AscW(c) < 256, AscW(c), 63))).ToArray()
                  pdf.Write(b, 0, b.Length)
                End Sub
    write("%PDF-1.4" & vbLf & "%" & ChrW(&HE2) & ChrW(&HE3) & ChrW(&HCF) & ChrW(&HD3) & vbLf)
    Dim xref = "0000000000 65535 f" & vbCrLf
    For i = 0 To objects.Count - 1
      xref &= pdf.Length.ToString("D10") & " 00000 n" & vbCrLf
      write($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
    Next
    Dim start = pdf.Length
    write($"xref" & vbLf & $"0 {objects.Count + 1}" & vbLf & xref & $"trailer" & vbLf &
          $"<< /Size {objects.Count + 1} /Root 1 0 R /Info 4 0 R >>" & vbLf & $"startxref" & vbLf & start & vbLf & "%%EOF" & vbLf)
    pdf.WriteTo(stream)
  End Sub

End Class

End Namespace
