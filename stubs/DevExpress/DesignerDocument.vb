' Stand-in for the DevExpress WPF report designer's document model (the real library can't be had here):
' the document, its preview, its change service, its report model and its diagram of
' label items. No WPF: this part runs under Mono.
Imports System.Linq.Expressions
Imports System.Reflection
Imports DevExpress.Drawing
Imports DevExpress.Xpf.Diagram
Imports DevExpress.Xpf.Reports.UserDesigner.XRDiagram
Imports DevExpress.XtraReports.UI

Namespace DevExpress.Xpf.Reports.UserDesigner

Public Enum ReportDesignerDocumentViewKind
  Designer
  Preview
End Enum

''' <summary>Changes to a report inside MakeChanges.</summary>
Public Interface IXRChangeService
  Sub SetProperty(Of T)(component As T, exp As Expression(Of Func(Of T, Object)), value As Object)
  Sub AddItem(component As IComponent)
  Sub RemoveItem(component As IComponent)
End Interface

''' <summary>A report open in the designer.</summary>
Public Class ReportDesignerDocument
  Implements INotifyPropertyChanged, IXRChangeService

  Private _viewKind As ReportDesignerDocumentViewKind
  Private _preview As XtraReport
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Public Sub New(report As XtraReport)
    Me.Report = report
    ReportModel = New ReportModel(report)
    Diagram = New ReportDiagram(report)
  End Sub

  Public ReadOnly Property Report As XtraReport
  Public ReadOnly Property ReportModel As ReportModel
  Public ReadOnly Property Diagram As ReportDiagram

  Public ReadOnly Property Title As String
    Get
      Return Report.DisplayName
    End Get
  End Property

  ''' <summary>A copy of Report with its data, made anew when the view becomes Preview and after changes made in Preview.</summary>
  Public ReadOnly Property PreviewReport As XtraReport
    Get
      If _preview Is Nothing Then BuildPreview()
      Return _preview
    End Get
  End Property

  Public Property ViewKind As ReportDesignerDocumentViewKind
    Get
      Return _viewKind
    End Get
    Set(value As ReportDesignerDocumentViewKind)
      If value = _viewKind Then Return
      _viewKind = value
      If value = ReportDesignerDocumentViewKind.Preview Then BuildPreview()
      Changed(NameOf(ViewKind))
    End Set
  End Property

  Public Sub MakeChanges(changes As Action(Of IXRChangeService))
    ' No undo step is recorded for these changes here, unlike DevExpress, where changes made
    ' through MakeChanges can be undone and redone in the designer.
    changes(Me)
    Changed(NameOf(Title))
    If _viewKind = ReportDesignerDocumentViewKind.Preview Then BuildPreview()
  End Sub

  Private Sub BuildPreview()
    If _preview IsNot Nothing Then RemoveHandler _preview.DocumentCreated, AddressOf OnPreviewCreated
    _preview = New XtraReport
    Using ms As New MemoryStream
      Report.SaveLayoutToXml(ms)
      ms.Position = 0
      _preview.LoadLayoutFromXml(ms)
    End Using
    _preview.DataSource = Report.DataSource
    AddHandler _preview.DocumentCreated, AddressOf OnPreviewCreated
    _preview.CreateDocument()
  End Sub

  Private Sub OnPreviewCreated(sender As Object, e As EventArgs)
    Changed(NameOf(PreviewReport))
  End Sub

  Private Sub Changed(name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub

  ''' <summary>Sets the property that exp names (looking through a boxing Convert).</summary>
  Private Sub SetProperty(Of T)(component As T, exp As Expression(Of Func(Of T, Object)), value As Object) Implements IXRChangeService.SetProperty
    Dim body = exp.Body
    If TypeOf body Is UnaryExpression Then body = DirectCast(body, UnaryExpression).Operand
    Dim prop = DirectCast(DirectCast(body, MemberExpression).Member, PropertyInfo)
    prop.SetValue(component, If(value Is Nothing, Nothing, CTypeDynamic(value, prop.PropertyType)))
  End Sub

  Private Sub AddItem(component As IComponent) Implements IXRChangeService.AddItem
    Report.ComponentStorage.Add(component)
  End Sub

  Private Sub RemoveItem(component As IComponent) Implements IXRChangeService.RemoveItem
    Report.ComponentStorage.Remove(component)
  End Sub
End Class

Public Class ReportModel
  Private ReadOnly _report As XtraReport

  Friend Sub New(report As XtraReport)
    _report = report
    LayoutProperties = New LayoutProperties(report)
  End Sub

  Public ReadOnly Property LayoutProperties As LayoutProperties

  Public Property ReportUnit As ReportUnit
    Get
      Return _report.ReportUnit
    End Get
    Set(value As ReportUnit)
      _report.ReportUnit = value
    End Set
  End Property
End Class

Public Class LayoutProperties
  Private ReadOnly _report As XtraReport

  Friend Sub New(report As XtraReport)
    _report = report
  End Sub

  Public Property PageMarginF As DXMargins
    Get
      Return _report.Margins
    End Get
    Set(value As DXMargins)
      _report.Margins = value
    End Set
  End Property
End Class

''' <summary>The designer's surface: an item per label of the report, the selection, the undo steps.</summary>
Public Class ReportDiagram
  Private ReadOnly _report As XtraReport
  Private ReadOnly _items As New Dictionary(Of XRLabel, XRLabelDiagramItem)

  Friend Sub New(report As XtraReport)
    _report = report
  End Sub

  Public ReadOnly Property SelectedItems As IList(Of DiagramItem) = New List(Of DiagramItem)
  Public ReadOnly Property UndoManager As New UndoManager

  Public ReadOnly Property Items As IList(Of DiagramItem)
    Get
      Return LabelsOf(_report).Select(Function(l) As DiagramItem
                                        If Not _items.ContainsKey(l) Then _items(l) = New XRLabelDiagramItem(l)
                                        Return _items(l)
                                      End Function).ToList()
    End Get
  End Property

  Private Shared Function LabelsOf(band As Band) As IEnumerable(Of XRLabel)
    Dim rb = TryCast(band, XtraReportBase)
    Return If(rb Is Nothing, band.Labels, band.Labels.Concat(rb.Bands.SelectMany(AddressOf LabelsOf)))
  End Function
End Class

''' <summary>The undo steps; this designer records none.</summary>
Public Class UndoManager
  ''' <summary>
  ''' The body is empty in this stub, so nothing is cleared; the DevExpress undo manager's Clear
  ''' empties its undo and redo history.
  ''' </summary>
  Public Sub Clear()
  End Sub
End Class

Public Class ReportDesignerDocumentEventArgs
  Inherits EventArgs
  Public Sub New(document As ReportDesignerDocument)
    Me.Document = document
  End Sub
  Public ReadOnly Property Document As ReportDesignerDocument
End Class

Public Class ReportDesignerDocumentClosingEventArgs
  Inherits ReportDesignerDocumentEventArgs
  Public Sub New(document As ReportDesignerDocument)
    MyBase.New(document)
  End Sub
  ''' <summary>
  ''' CloseDocument in this stub never reads this and shows no save prompt; in DevExpress it decides
  ''' whether the designer asks to save unsaved changes before the document closes.
  ''' </summary>
  Public Property ShowConfirmationMessageIfDocumentContainsUnsavedChanges As Boolean
  Public Property Cancel As Boolean
End Class

End Namespace

Namespace DevExpress.Xpf.Diagram
''' <summary>An item on the designer's surface.</summary>
Public MustInherit Class DiagramItem
End Class
End Namespace

Namespace DevExpress.Xpf.Reports.UserDesigner.XRDiagram
Public Class XRLabelDiagramItem
  Inherits DiagramItem

  Public Sub New(label As XRLabel)
    XRObject = label
  End Sub

  Public ReadOnly Property XRObject As XRLabel

  Public Overrides Function ToString() As String
    Return $"{XRObject.Name}  [{XRObject.Field}]  {XRObject.TextFormatString}"
  End Function
End Class
End Namespace
