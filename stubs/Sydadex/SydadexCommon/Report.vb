' Stand-in for the maker's framework (Sydadex): the report model that the designer edits and
' saves, its page setup, export options and parameters, and the services it calls.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Reflection
Imports Sydadex.Sql

Namespace Sydadex.Common
<SDL("PRINTABLE REPORT")>
Public Class PrintableReport
  Public Property CatalogLocation As FileLocation
  Public Property LinkedQueries As LinkedQueries
  Public Property Layout As XDocument
  Public Property PageConfiguration As PageConfiguration
  Public Property ExportOptions As ReportExportOptions
  Public Property Parameters As New ObservableCollection(Of Parameter)

  ''' <summary>Where the report was opened from or last saved to; Nothing for a new report.</summary>
  <NoSerialize> Public Property ActualLocation As FileLocation

  ''' <summary>The text last read or written, to tell unsaved changes.</summary>
  Private _SavedText As String

  Public ReadOnly Property SaveLocation As FileLocation
    Get
      Return ActualLocation
    End Get
  End Property

  Public ReadOnly Property FileName As String
    Get
      Return ActualLocation?.Name
    End Get
  End Property

  Private _Catalog As ICommonCatalog
  ''' <summary>Opened from CatalogLocation when first asked for.</summary>
  Public ReadOnly Property Catalog As ICommonCatalog
    Get
      If _Catalog Is Nothing AndAlso Not CatalogLocation.IsNullOrEmpty Then _Catalog = New SqliteCatalog(CatalogLocation)
      Return _Catalog
    End Get
  End Property

  Public ReadOnly Property HasLinkedQueries As Boolean
    Get
      Return LinkedQueries IsNot Nothing AndAlso LinkedQueries.Items.Any()
    End Get
  End Property

  Public Shared Function Open(location As FileLocation) As PrintableReport
    Dim report = location.SydadexDeserialize(Of PrintableReport)()
    report.ActualLocation = location
    report._SavedText = report.SydadexSerialize()
    report.SetCatalog(report.Catalog, report.CatalogLocation)
    Return report
  End Function

  ''' <summary>The catalog at location: cat when it is that one, else the one opened there.</summary>
  Public Sub SetCatalog(cat As ICommonCatalog, location As FileLocation)
    If cat IsNot Nothing AndAlso Not location.IsNullOrEmpty AndAlso cat.Guid <> SqliteCatalog.GuidOf(location.Localizator) Then cat = New SqliteCatalog(location)
    _Catalog = cat
    CatalogLocation = location
    If LinkedQueries IsNot Nothing Then
      LinkedQueries.Catalog = cat
      LinkedQueries.ParameterDependent = Me
    End If
  End Sub

  Public Sub SaveAs(location As FileLocation)
    _SavedText = Me.SydadexSerialize()
    File.WriteAllText(location.Localizator, _SavedText)
    ActualLocation = location
  End Sub

  ''' <summary>Saves where the report is and puts it on top of the recent files.</summary>
  Public Sub SaveAndUpdateRecentFiles(userProperties As IUserProperties(Of RecentFile))
    SaveAs(ActualLocation)
    userProperties.FindRecentFile(ActualLocation, True)
  End Sub

  ''' <summary>The report's parameters that its predicates name (as @Name).</summary>
  Public Function UsedParameters() As List(Of Parameter)
    Dim names = If(LinkedQueries?.Predicates, New List(Of PredicateBase)).Select(Function(p) p.ParameterName).Where(Function(n) n IsNot Nothing).ToList()
    Return Parameters.Where(Function(p) names.Contains(p.Name, StringComparer.OrdinalIgnoreCase)).ToList()
  End Function

  ''' <summary>Asks the value of each parameter that has none.</summary>
  Public Sub RequestParameters(parameters As IEnumerable(Of Parameter), cat As ICommonCatalog)
    For Each p In parameters.Where(Function(x) String.IsNullOrEmpty(x.Value))
      p.Value = UserInteraction.AskValue(p.Name, p.Value)
    Next
  End Sub

  ''' <summary>True when the report may close: no unsaved changes, or the user saved or dropped them.</summary>
  Public ReadOnly Property PermisoParaCerrar As Boolean
    Get
      If Me.SydadexSerialize() = _SavedText Then Return True
      Select Case UserInteraction.PreguntaCancelable(If(ActualLocation Is Nothing, Language.Literals.AskSaveChanges,
          String.Format(Language.Literals.AskSaveChangesOfParameterBetweenQuotes, ActualLocation.Localizator)))
        Case QuestionResult.No : Return True
        Case QuestionResult.Si
          If ActualLocation Is Nothing Then Return False
          SaveAs(ActualLocation)
          Return True
        Case Else : Return False
      End Select
    End Get
  End Property
End Class

Public Interface IPageConfiguration
  Property PaperKind As String
  Property IsLandscape As Boolean
  Property MarginLeft As Integer
  Property MarginRight As Integer
  Property MarginTop As Integer
  Property MarginBottom As Integer
End Interface

''' <summary>Paper kind by enum name; margins in tenths of a millimetre.</summary>
<SDL("PAGE CONFIGURATION")>
Public Class PageConfiguration
  Implements IPageConfiguration
  Public Property PaperKind As String = "A4" Implements IPageConfiguration.PaperKind
  Public Property IsLandscape As Boolean Implements IPageConfiguration.IsLandscape
  Public Property MarginLeft As Integer = 100 Implements IPageConfiguration.MarginLeft
  Public Property MarginRight As Integer = 100 Implements IPageConfiguration.MarginRight
  Public Property MarginTop As Integer = 100 Implements IPageConfiguration.MarginTop
  Public Property MarginBottom As Integer = 100 Implements IPageConfiguration.MarginBottom
End Class

<SDL("REPORT EXPORT OPTIONS")>
Public Class ReportExportOptions
  Public Property Title As String
  Public Property Author As String
  Public Property KeyWords As String
  Public Property Subject As String
  Public Property DocumentName As String
  Public Property ExportDirectory As DirectoryInfo
  Public Property ExportInTempFolder As Boolean = True

  ''' <summary>True when all is as in new options.</summary>
  Public ReadOnly Property IsEmpty As Boolean
    Get
      Return {Title, Author, KeyWords, Subject, DocumentName}.All(AddressOf String.IsNullOrEmpty) AndAlso ExportDirectory Is Nothing AndAlso ExportInTempFolder
    End Get
  End Property
End Class

<SDL("PARAMETER")>
Public Class Parameter
  Public Property Name As String
  Public Property Value As String
End Class

Public Interface IPrintableReportService
  Sub UpdatePageConfiguration(xtraReport As IServiceProvider, printableReport As PrintableReport)
  Sub OnCreateDataset(report As PrintableReport, loadData As Boolean, ds As DataSet)
End Interface

Public Interface IPrintableReportSetValueService
  Sub SetValue(Of T As {Class, IComponent})(component As T, exp As Expression(Of Func(Of T, Object)), value As Object)
End Interface

''' <summary>Sets the property that exp names.</summary>
Public Class PrintableReportSetValueService
  Implements IPrintableReportSetValueService
  Public Sub SetValue(Of T As {Class, IComponent})(component As T, exp As Expression(Of Func(Of T, Object)), value As Object) Implements IPrintableReportSetValueService.SetValue
    Dim body = exp.Body
    If TypeOf body Is UnaryExpression Then body = DirectCast(body, UnaryExpression).Operand
    DirectCast(DirectCast(body, MemberExpression).Member, PropertyInfo).SetValue(component, value)
  End Sub
End Class

Public NotInheritable Class Statics
  Public Shared Property PrintableReportService As IPrintableReportService
End Class
End Namespace
