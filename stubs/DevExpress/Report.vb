' Stand-in for DevExpress reporting (the real library can't be had here): the report, its bands, labels,
' calculated fields, page setup and layout XML. No WPF: this part runs under Mono.
Imports DevExpress.DataAccess
Imports DevExpress.Drawing

Namespace DevExpress.XtraReports.UI

Public Enum ReportUnit
  HundredthsOfAnInch
  TenthsOfAMillimeter
End Enum

''' <summary>A named part of a report that holds labels.</summary>
Public Class Band
  Inherits Component
  Public Property Name As String
  Public ReadOnly Property Labels As New List(Of XRLabel)
End Class

''' <summary>A band bound to data, with its own bands.</summary>
Public Class XtraReportBase
  Inherits Band
  Public Property DataSource As Object
  Public Property DataMember As String
  Public ReadOnly Property Bands As New List(Of Band)
End Class

Public Class DetailReportBand
  Inherits XtraReportBase
End Class

Public Class XRLabel
  Public Property Name As String
  ''' <summary>The bound field, e.g. "Orders.Id".</summary>
  Public Property Field As String
  Public Property TextFormatString As String
End Class

Public Class CalculatedField
  Inherits Component
  Public Property Name As String
  Public Property DataSource As Object
  Public Property DataMember As String
  Public Property Expression As String
End Class

Partial Public Class XtraReport
  Inherits XtraReportBase
  Implements IServiceProvider

  Private _unit As ReportUnit
  Public Property DisplayName As String
  Public Property Landscape As Boolean
  Public Property PaperKind As PaperKind = PaperKind.Letter
  Public Property Margins As New DXMargins(100, 100, 100, 100)
  Public ReadOnly Property CalculatedFields As New List(Of CalculatedField)
  Public ReadOnly Property ComponentStorage As New List(Of IComponent)

  ''' <summary>The unit of Margins, PageWidth and PageHeight; a change keeps the margins' size.</summary>
  Public Property ReportUnit As ReportUnit
    Get
      Return _unit
    End Get
    Set(value As ReportUnit)
      Dim f As Single = If(value = _unit, 1, If(value = ReportUnit.TenthsOfAMillimeter, 2.54F, 1 / 2.54F))
      Margins = New DXMargins(Margins.Left * f, Margins.Right * f, Margins.Top * f, Margins.Bottom * f)
      _unit = value
    End Set
  End Property

  Public ReadOnly Property PageWidth As Integer
    Get
      Return PageSize(If(Landscape, 1, 0))
    End Get
  End Property

  Public ReadOnly Property PageHeight As Integer
    Get
      Return PageSize(If(Landscape, 0, 1))
    End Get
  End Property

  ''' <summary>Side i (0 width, 1 height) of the portrait paper, in the report unit.</summary>
  Private Function PageSize(i As Integer) As Integer
    Dim mm10 As Integer() ' tenths of a millimetre
    Select Case PaperKind
      Case PaperKind.A3 : mm10 = {2970, 4200}
      Case PaperKind.A4 : mm10 = {2100, 2970}
      Case PaperKind.A5 : mm10 = {1480, 2100}
      Case PaperKind.Legal : mm10 = {2159, 3556}
      ' Any kind not listed gets Letter size in this stub, unlike DevExpress, which gives each
      ' paper kind its own size.
      Case Else : mm10 = {2159, 2794} ' Letter, and the kinds not listed
    End Select
    Return If(_unit = ReportUnit.TenthsOfAMillimeter, mm10(i), CInt(Math.Round(mm10(i) / 2.54)))
  End Function

  ''' <summary>Raised by CreateDocument: the designer's preview shows DocumentTable.</summary>
  Friend Event DocumentCreated As EventHandler
  Friend DocumentTable As DataTable

  ''' <summary>Takes the rows the report shows; it is quick, so background changes nothing.</summary>
  Public Sub CreateDocument(Optional background As Boolean = False)
    DocumentTable = ReportTable()
    RaiseEvent DocumentCreated(Me, EventArgs.Empty)
  End Sub

  Private Function ProvideService(serviceType As Type) As Object Implements IServiceProvider.GetService
    Return If(serviceType.IsInstanceOfType(Me), Me, GetService(serviceType))
  End Function

  Public Sub SaveLayoutToXml(stream As Stream)
    Dim root = WriteBand(New XElement("Report"), Me)
    ' ComponentStorage is always written empty here; DevExpress writes the components it holds,
    ' such as data sources, into the layout.
    root.Add(Attr("DisplayName", DisplayName), Attr("Landscape", Landscape), Attr("PaperKind", PaperKind), Attr("Margins", Margins), Attr("ReportUnit", _unit),
      New XElement("CalculatedFields", CalculatedFields.Select(Function(f) New XElement("CalculatedField",
        Attr("Name", f.Name), Attr("DataMember", f.DataMember), Attr("Expression", f.Expression)))),
      New XElement("ComponentStorage"))
    Call New XDocument(root).Save(stream)
  End Sub

  ''' <summary>Replaces the layout. With strict an unknown band element is an error, else it is skipped.
  ''' ComponentStorage is not read back: its components hold data.</summary>
  Public Sub LoadLayoutFromXml(stream As Stream, Optional strict As Boolean = True)
    Dim root = XDocument.Load(stream).Root
    ReadBand(root, Me, strict)
    DisplayName = A(root, "DisplayName")
    Landscape = A(root, "Landscape") = "true"
    If A(root, "ReportUnit") IsNot Nothing Then _unit = [Enum].Parse(GetType(ReportUnit), A(root, "ReportUnit"))
    If A(root, "PaperKind") IsNot Nothing Then PaperKind = [Enum].Parse(GetType(PaperKind), A(root, "PaperKind"))
    If A(root, "Margins") IsNot Nothing Then Margins = DXMargins.Parse(A(root, "Margins"))
    CalculatedFields.Clear()
    CalculatedFields.AddRange(Children(root, "CalculatedFields").Select(Function(f) New CalculatedField With {
      .Name = A(f, "Name"), .DataMember = A(f, "DataMember"), .Expression = A(f, "Expression")}))
  End Sub

  Private Shared Function WriteBand(el As XElement, band As Band) As XElement
    el.Add(Attr("Name", band.Name), band.Labels.Select(Function(l) New XElement("Label",
      Attr("Name", l.Name), Attr("Field", l.Field), Attr("TextFormatString", l.TextFormatString))))
    Dim rb = TryCast(band, XtraReportBase)
    If rb IsNot Nothing Then el.Add(Attr("DataMember", rb.DataMember), New XElement("Bands", rb.Bands.Select(Function(b) WriteBand(New XElement(b.GetType().Name), b))))
    Return el
  End Function

  Private Shared Sub ReadBand(el As XElement, band As Band, strict As Boolean)
    band.Name = A(el, "Name")
    band.Labels.Clear()
    band.Labels.AddRange(el.Elements("Label").Select(Function(l) New XRLabel With {
      .Name = A(l, "Name"), .Field = A(l, "Field"), .TextFormatString = A(l, "TextFormatString")}))
    Dim rb = TryCast(band, XtraReportBase)
    If rb Is Nothing Then Return
    rb.DataMember = A(el, "DataMember")
    rb.Bands.Clear()
    For Each b In Children(el, "Bands")
      Dim nb = If(b.Name = "Band", New Band, If(b.Name = "DetailReportBand", New DetailReportBand, Nothing))
      If nb Is Nothing AndAlso strict Then Throw New Xml.XmlException($"Unknown band element {b.Name}")
      If nb Is Nothing Then Continue For
      ReadBand(b, nb, strict)
      rb.Bands.Add(nb)
    Next
  End Sub

  Private Shared Function Children(el As XElement, name As String) As IEnumerable(Of XElement)
    Return If(el.Element(name)?.Elements(), Enumerable.Empty(Of XElement)())
  End Function

  Private Shared Function A(el As XElement, name As String) As String
    Return el.Attribute(name)?.Value
  End Function

  Private Shared Function Attr(name As String, value As Object) As XAttribute
    Return If(value Is Nothing, Nothing, New XAttribute(name, value))
  End Function

End Class

End Namespace

Namespace DevExpress.Drawing

''' <summary>Page margins in the report's unit.</summary>
Public Structure DXMargins
  Public Left, Right, Top, Bottom As Single

  Public Sub New(left As Single, right As Single, top As Single, bottom As Single)
    Me.Left = left : Me.Right = right : Me.Top = top : Me.Bottom = bottom
  End Sub

  Public Shared Widening Operator CType(m As Margins) As DXMargins
    Return If(m Is Nothing, Nothing, New DXMargins(m.Left, m.Right, m.Top, m.Bottom))
  End Operator

  Public Overrides Function ToString() As String
    Return String.Join(", ", {Left, Right, Top, Bottom}.Select(Function(v) v.ToString(CultureInfo.InvariantCulture)))
  End Function

  Friend Shared Function Parse(s As String) As DXMargins
    Dim v = s.Split(","c).Select(Function(p) Single.Parse(p, CultureInfo.InvariantCulture)).ToArray()
    Return New DXMargins(v(0), v(1), v(2), v(3))
  End Function
End Structure

End Namespace
