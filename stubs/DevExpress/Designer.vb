' Stand-in for the DevExpress WPF report designer control (the real library can't be had here): plain WPF,
' a ribbon with a Designer page and a Preview page on top, and the open documents as closable tabs. The
' Designer view lists the report's labels; the Preview view shows the preview report's title and rows.
Imports System.Windows.Markup
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Diagram
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.XtraReports.UI

Namespace DevExpress.Xpf.Reports.UserDesigner

Public Class ReportDesignerBase
  Inherits ContentControl

  Public Event DocumentClosing As EventHandler(Of ReportDesignerDocumentClosingEventArgs)
  Public Event DocumentClosed As EventHandler(Of ReportDesignerDocumentEventArgs)

  Protected Sub OnDocumentClosing(e As ReportDesignerDocumentClosingEventArgs)
    RaiseEvent DocumentClosing(Me, e)
  End Sub

  Protected Sub OnDocumentClosed(e As ReportDesignerDocumentEventArgs)
    RaiseEvent DocumentClosed(Me, e)
  End Sub
End Class

''' <summary>XAML children go to the Designer page of the ribbon.</summary>
<ContentProperty("DesignerPageItems")>
Public Class ReportDesigner
  Inherits ReportDesignerBase

  Public Shared ReadOnly ActiveDocumentProperty As DependencyProperty = DependencyProperty.Register(
    NameOf(ActiveDocument), GetType(ReportDesignerDocument), GetType(ReportDesigner),
    New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, ReportDesigner).OnActiveDocumentChanged(e)))

  Private ReadOnly _designerPage As New RibbonPage With {.Name = "DevExpress_Xpf_Reports_Ribbon_rpDesigner", .Header = "Designer"}
  Private ReadOnly _previewPage As New RibbonPage With {.Name = "DevExpress_Xpf_Reports_Ribbon_rpPreview", .Header = "Preview"}
  Private ReadOnly _tabs As New TabControl

  Public Event ActiveDocumentChanged As DependencyPropertyChangedEventHandler

  Public ReadOnly Property Ribbon As New RibbonControl
  Public ReadOnly Property Documents As New ObservableCollection(Of ReportDesignerDocument)
  Public ReadOnly Property RibbonCustomizationActions As New ObservableCollection(Of IControllerAction)

  ''' <summary>The program's own items on the Designer page.</summary>
  Public ReadOnly Property DesignerPageItems As UIElementCollection
    Get
      Return _designerPage.Items
    End Get
  End Property

  Public Sub New()
    Ribbon.Items.Add(_designerPage)
    Ribbon.Items.Add(_previewPage)
    Ribbon.SelectedIndex = 0
    ' Added first, so the view kind is set before the program's handlers run.
    AddHandler Ribbon.SelectedPageChanged, AddressOf OnSelectedPageChanged
    AddHandler RibbonCustomizationActions.CollectionChanged,
      Sub(s, e)
        For Each a In If(e.NewItems, New ArrayList).OfType(Of InsertRibbonPageItemAction)()
          a.Ribbon = Ribbon
        Next
      End Sub
    AddHandler _tabs.SelectionChanged,
      Sub(s, e)
        If e.OriginalSource Is _tabs Then ActiveDocument = TryCast(TryCast(_tabs.SelectedItem, TabItem)?.Tag, ReportDesignerDocument)
      End Sub
    Dim root As New DockPanel
    DockPanel.SetDock(Ribbon, Dock.Top)
    root.Children.Add(Ribbon)
    root.Children.Add(_tabs)
    Content = root
  End Sub

  Public Property ActiveDocument As ReportDesignerDocument
    Get
      Return GetValue(ActiveDocumentProperty)
    End Get
    Set(value As ReportDesignerDocument)
      SetValue(ActiveDocumentProperty, value)
    End Set
  End Property

  ''' <summary>Activates the report's document, opening one if the report has none.</summary>
  Public Function OpenDocument(report As XtraReport) As ReportDesignerDocument
    Dim doc = Documents.FirstOrDefault(Function(d) d.Report Is report)
    If doc Is Nothing Then Return NewDocument(report)
    ActiveDocument = doc
    Return doc
  End Function

  Public Function NewDocument(report As XtraReport) As ReportDesignerDocument
    Dim doc As New ReportDesignerDocument(report)
    Dim title As New TextBlock
    title.SetBinding(TextBlock.TextProperty, New Binding(NameOf(doc.Title)) With {.Source = doc})
    Dim close As New Button With {.Content = "×", .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(4, 0, 4, 0)}
    Dim header As New StackPanel With {.Orientation = Orientation.Horizontal}
    header.Children.Add(title)
    header.Children.Add(close)
    Dim tab As New TabItem With {.Header = header, .Tag = doc}
    AddHandler close.Click, Sub() CloseDocument(doc, tab)
    AddHandler doc.PropertyChanged, Sub(s, e) OnDocumentChanged(doc, tab, e.PropertyName)
    ShowView(doc, tab)
    Documents.Add(doc)
    _tabs.Items.Add(tab)
    ' A designer activates a document once its view is shown: after the caller has returned.
    Dispatcher.InvokeAsync(Sub() ActiveDocument = doc)
    Return doc
  End Function

  Private Sub CloseDocument(doc As ReportDesignerDocument, tab As TabItem)
    Dim e As New ReportDesignerDocumentClosingEventArgs(doc)
    OnDocumentClosing(e)
    If e.Cancel Then Return
    Documents.Remove(doc)
    _tabs.Items.Remove(tab)
    ActiveDocument = TryCast(TryCast(_tabs.SelectedItem, TabItem)?.Tag, ReportDesignerDocument)
    OnDocumentClosed(New ReportDesignerDocumentEventArgs(doc))
  End Sub

  Private Sub OnActiveDocumentChanged(e As DependencyPropertyChangedEventArgs)
    _tabs.SelectedItem = _tabs.Items.OfType(Of TabItem).FirstOrDefault(Function(t) t.Tag Is ActiveDocument)
    SelectPageOfViewKind()
    RaiseEvent ActiveDocumentChanged(Me, e)
  End Sub

  Private Sub SelectPageOfViewKind()
    If ActiveDocument Is Nothing Then Return
    Ribbon.SelectedItem = If(ActiveDocument.ViewKind = ReportDesignerDocumentViewKind.Preview, _previewPage, _designerPage)
  End Sub

  Private Sub OnSelectedPageChanged(sender As Object, e As RibbonPropertyChangedEventArgs)
    If ActiveDocument Is Nothing Then Return
    If e.NewValue Is _previewPage OrElse e.NewValue Is _designerPage Then
      ActiveDocument.ViewKind = If(e.NewValue Is _previewPage, ReportDesignerDocumentViewKind.Preview, ReportDesignerDocumentViewKind.Designer)
    End If
  End Sub

  Private Sub OnDocumentChanged(doc As ReportDesignerDocument, tab As TabItem, name As String)
    If name = NameOf(doc.ViewKind) OrElse (name = NameOf(doc.PreviewReport) AndAlso doc.ViewKind = ReportDesignerDocumentViewKind.Preview) Then ShowView(doc, tab)
    If name = NameOf(doc.ViewKind) AndAlso doc Is ActiveDocument Then SelectPageOfViewKind()
  End Sub

  Private Shared Sub ShowView(doc As ReportDesignerDocument, tab As TabItem)
    ' The preview here is the report's title over a read-only grid of its table rows, not the
    ' laid-out pages that the DevExpress preview shows.
    If doc.ViewKind = ReportDesignerDocumentViewKind.Preview Then
      tab.Content = New GroupBox With {.Header = doc.PreviewReport.DisplayName, .Margin = New Thickness(4),
        .Content = New DataGrid With {.IsReadOnly = True, .ItemsSource = doc.PreviewReport.DocumentTable?.DefaultView}}
    Else
      doc.Diagram.SelectedItems.Clear()
      Dim list As New ListBox With {.SelectionMode = SelectionMode.Extended, .ItemsSource = doc.Diagram.Items}
      AddHandler list.SelectionChanged,
        Sub(s, e)
          doc.Diagram.SelectedItems.Clear()
          For Each item As DiagramItem In list.SelectedItems
            doc.Diagram.SelectedItems.Add(item)
          Next
        End Sub
      ' A label for a field of the report's data, put on the report's first plain band.
      Dim fields As New ComboBox With {.MinWidth = 160, .ItemsSource = doc.Report.ReportTable()?.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()}
      Dim add As New Button With {.Content = "Add label", .Margin = New Thickness(4, 0, 0, 0)}
      AddHandler add.Click,
        Sub()
          If fields.SelectedItem Is Nothing Then Return
          Dim band = doc.Report.Bands.FirstOrDefault(Function(b) Not TypeOf b Is XtraReportBase)
          If band Is Nothing Then
            band = New Band With {.Name = "Detail"}
            doc.Report.Bands.Add(band)
          End If
          band.Labels.Add(New XRLabel With {.Name = "label" & (doc.Diagram.Items.Count + 1), .Field = $"{doc.Report.DataMember}.{fields.SelectedItem}"})
          ShowView(doc, tab)
        End Sub
      Dim bar As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(4)}
      bar.Children.Add(fields)
      bar.Children.Add(add)
      Dim view As New DockPanel
      DockPanel.SetDock(bar, Dock.Top)
      view.Children.Add(bar)
      view.Children.Add(list)
      tab.Content = view
    End If
  End Sub

End Class

End Namespace
