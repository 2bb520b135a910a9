' Stand-in for the maker's framework (Sydadex): file locations, file kinds, folders and the small
' extension methods that the program calls.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common
Public MustInherit Class FileLocation
  ''' <summary>The path of the file.</summary>
  Public Property Localizator As String

  Public ReadOnly Property Name As String
    Get
      Return Path.GetFileNameWithoutExtension(Localizator)
    End Get
  End Property

  Public Function IsSameLocation(other As FileLocation) As Boolean
    Return other IsNot Nothing AndAlso String.Equals(Path.GetFullPath(Localizator), Path.GetFullPath(other.Localizator), StringComparison.OrdinalIgnoreCase)
  End Function
End Class

<SDL("FILE LOCATION")>
Public Class FileInfoLocation
  Inherits FileLocation

  Public Sub New()
  End Sub

  Public Sub New(file As FileInfo)
    Localizator = file.FullName
  End Sub

  Public ReadOnly Property File As FileInfo
    Get
      Return New FileInfo(Localizator)
    End Get
  End Property
End Class

''' <summary>Kinds of file. Text and TXT, Excel_xlsx and XLSX are one kind each.</summary>
Public Enum FileExtensions
  PDF
  TXT
  Text = TXT
  CSV
  XLSX
  Excel_xlsx = XLSX
  HTML
  Word_docx
  Informe
  SydadexAction
End Enum

Public Module SydadexDirectories
  Public ReadOnly Property TempDirectory As DirectoryInfo
    Get
      Return New DirectoryInfo(Path.Combine(Path.GetTempPath(), "Sydadex"))
    End Get
  End Property
End Module

Public Module Files
  ''' <summary>The settings file of the running program, in the user's application data.</summary>
  Public ReadOnly Property CurrentAppConfiguration As FileInfo
    Get
      Dim program = If(Assembly.GetEntryAssembly()?.GetName().Name, "Sydadex")
      Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), program, program & ".settings.xml"))
    End Get
  End Property
End Module

Public Module SydadexExtensions

  <Extension>
  Public Function GetExtension(kind As FileExtensions) As String
    Select Case kind
      Case FileExtensions.Word_docx : Return ".docx"
      Case FileExtensions.Informe : Return ".sdxr"
      Case FileExtensions.SydadexAction : Return ".sdxa"
      Case Else : Return "." & kind.ToString().ToLowerInvariant()
    End Select
  End Function

  <Extension>
  Public Function ToFileLocation(file As FileInfo) As FileLocation
    Return New FileInfoLocation(file)
  End Function

  <Extension>
  Public Function IsNullOrEmpty(location As FileLocation) As Boolean
    Return location Is Nothing OrElse String.IsNullOrWhiteSpace(location.Localizator)
  End Function

  <Extension>
  Public Function Cast(Of T)(o As Object) As T
    Return DirectCast(o, T)
  End Function

  <Extension>
  Public Function IfIsNull(Of T)(o As T, alternative As T) As T
    Return If(o Is Nothing, alternative, o)
  End Function

  <Extension>
  Public Function NullIfEmpty(s As String) As String
    Return If(String.IsNullOrEmpty(s), Nothing, s)
  End Function

  <Extension>
  Public Function IsNullOrEmpty(s As String) As Boolean
    Return String.IsNullOrEmpty(s)
  End Function

  <Extension>
  Public Function EntrecomillaSimple(s As String) As String
    Return "'" & s & "'"
  End Function

  <Extension>
  Public Function EmptyIfNull(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
    Return If(items, Enumerable.Empty(Of T)())
  End Function

  <Extension>
  Public Function IsNullOrEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
    Return items Is Nothing OrElse Not items.Any()
  End Function

  <Extension>
  Public Function IsNotEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
    Return items.Any()
  End Function

  ''' <summary>The values that appear more than once, each once.</summary>
  <Extension>
  Public Function Duplicates(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
    Return items.GroupBy(Function(i) i).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key)
  End Function

  <Extension>
  Public Function FirstNotNull(Of T)(items As IEnumerable(Of T)) As T
    Return items.FirstOrDefault(Function(i) i IsNot Nothing)
  End Function

  <Extension>
  Public Function FirstOrDefaultOfType(Of T)(items As Collections.IEnumerable) As T
    Return items.OfType(Of T)().FirstOrDefault()
  End Function

  <Extension>
  Public Function NameWithoutExtension(file As FileInfo) As String
    Return Path.GetFileNameWithoutExtension(file.Name)
  End Function

  <Extension>
  Public Function IsoDateForFilename(d As Date) As String
    Return d.ToString("yyyy-MM-dd HH.mm.ss")
  End Function

  <Extension>
  Public Function Combine(dir As DirectoryInfo, fileName As String, kind As FileExtensions) As FileInfo
    Return New FileInfo(Path.Combine(dir.FullName, fileName & kind.GetExtension()))
  End Function

  <Extension>
  Public Sub CreateIfNotExists(dir As DirectoryInfo)
    If Not Directory.Exists(dir.FullName) Then dir.Create()
  End Sub

  <Extension>
  Public Sub WriteBytes(file As FileInfo, bytes As Byte())
    IO.File.WriteAllBytes(file.FullName, bytes)
  End Sub

  <Extension>
  Public Sub WriteText(file As FileInfo, text As String)
    IO.File.WriteAllText(file.FullName, text)
  End Sub

  <Extension>
  Public Function IsNotNullAndExists(file As FileInfo) As Boolean
    Return file IsNot Nothing AndAlso IO.File.Exists(file.FullName)
  End Function

  <Extension>
  Public Function ToDirectoryInfo(folder As Environment.SpecialFolder) As DirectoryInfo
    Return New DirectoryInfo(Environment.GetFolderPath(folder))
  End Function

  ''' <summary>Opens the file with the program the system has for it, where it has one.</summary>
  <Extension>
  Public Sub Start(file As FileInfo)
    Try
      Process.Start(New ProcessStartInfo(file.FullName) With {.UseShellExecute = True})
    Catch ex As ComponentModel.Win32Exception
      Console.WriteLine($"{file.FullName}: {ex.Message}")
    End Try
  End Sub

  <Extension>
  Public Function ToByteArray(stream As MemoryStream) As Byte()
    Return stream.ToArray()
  End Function

  <Extension>
  Public Function ReadString(stream As Stream) As String
    stream.Position = 0
    Return New StreamReader(stream).ReadToEnd()
  End Function

  <Extension>
  Public Function ToStream(s As String) As Stream
    Return New MemoryStream(Text.Encoding.UTF8.GetBytes(s))
  End Function

  <Extension>
  Public Function ToXml(s As String) As XDocument
    Return XDocument.Parse(s)
  End Function

  <Extension>
  Public Function GetDescendant(node As XContainer, name As String) As XElement
    Return node.Descendants(name).FirstOrDefault()
  End Function

  <Extension>
  Public Function GetChild(node As XElement, name As String) As XElement
    Return node.Element(name)
  End Function

  <Extension>
  Public Function GetAttribute(node As XElement, name As String) As String
    Return node.Attribute(name)?.Value
  End Function

  <Extension>
  Public Function ToEnum(Of T As Structure)(s As String) As T
    Return [Enum].Parse(GetType(T), s, True)
  End Function

  <Extension>
  Public Function GetEnumAttribute(Of T As Attribute)(value As [Enum]) As T
    Return value.GetType().GetField(value.ToString()).GetCustomAttribute(Of T)()
  End Function

  ''' <summary>Moves the table into ds, out of the data set it was in.</summary>
  <Extension>
  Public Sub ChangeDataSet(table As DataTable, ds As DataSet)
    table.DataSet?.Tables.Remove(table)
    ds.Tables.Add(table)
  End Sub

  <Extension>
  Public Function CheckUniqueCandidates(table As DataTable, columns As IEnumerable(Of DataColumn)) As UniqueCandidatesCheck
    Dim keys = table.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(ChrW(0), columns.Select(Function(c) Convert.ToString(r(c)))))
    Return New UniqueCandidatesCheck With {.AreUniqueCandidates = Not keys.Duplicates().Any()}
  End Function
End Module

Public Class UniqueCandidatesCheck
  Public Property AreUniqueCandidates As Boolean
End Class
End Namespace
