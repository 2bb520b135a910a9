' Helpers that move an XtraReport's layout to and from XML and reattach data binding after a
' layout is loaded. LoadPrintableDocument restores the layout, name and page setup.
' SetDataMembersFromLayout then reads the DataMember attributes from the stored layout XML. It
' applies them to the report, its detail report bands and its calculated fields, through a service
' that sets each value.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Linq
Imports Sydadex.Common
Imports Sydadex.Sql
Imports DevExpress.Pdf.Native
Imports DevExpress.XtraReports.Native
Imports DevExpress.XtraReports.UI

Namespace View

    Public Module ExtensionsOfXtraReport

        <Runtime.CompilerServices.Extension>
        Public Function ToXDocument(report As XtraReport) As XDocument
            Dim ms As New MemoryStream
            report.SaveLayoutToXml(ms)
            Dim doc = ms.ReadString().ToXml()
            ' The component storage, where CreateXtraReport places the data source, is stripped so
            ' that saved layouts hold no data.
            doc.GetDescendant("ComponentStorage").Remove()
            Return doc
        End Function

        <Runtime.CompilerServices.Extension>
        Public Sub InitializeProperties(report As XtraReport)
            report.ReportUnit = ReportUnit.TenthsOfAMillimeter
        End Sub

        <Runtime.CompilerServices.Extension>
        Public Sub LoadPrintableDocument(report As XtraReport, printable As PrintableReport)
            report.LoadLayoutFromXml(printable.Layout.ToString.ToStream, False)
            report.Name = printable.FileName
            report.DisplayName = printable.FileName
            If printable.PageConfiguration IsNot Nothing Then
                Dim service = Statics.PrintableReportService
                ' When a service is registered it applies the whole page configuration; without
                ' one, only the orientation is copied.
                If service IsNot Nothing Then
                    service.UpdatePageConfiguration(report, printable)
                Else
                    report.Landscape = printable.PageConfiguration.IsLandscape
                End If
            End If
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Sub SetDataMembersFromLayout(dxReport As XtraReport, printableReport As PrintableReport, Optional setValueService As IPrintableReportSetValueService = Nothing)

            If setValueService Is Nothing Then setValueService = New PrintableReportSetValueService()

            ' With no stored layout, the report is bound to the first linked query item, or to
            ' nothing when there is none.
            If printableReport.Layout Is Nothing Then
                setValueService.SetValue(dxReport, Function(rep) rep.DataMember, printableReport.LinkedQueries?.Items?.FirstOrDefault?.Name)
                Exit Sub
            End If

            setValueService.SetValue(dxReport, Function(rep) rep.DataMember, printableReport.Layout.Root.GetAttribute("DataMember"))
            Dim bands = printableReport.Layout.Root.GetChild("Bands")
            For Each currentBand As Band In dxReport.Bands
                ' Only detail report bands carry their own data source and member, so all other
                ' bands are skipped.
                If TypeOf currentBand Is XtraReportBase Then
                    Dim reportBand = CType(currentBand, XtraReportBase)
                    setValueService.SetValue(reportBand, Function(b) b.DataSource, dxReport.DataSource)
                    ' The matching node is looked up by Name among all descendants of the Bands
                    ' element, so nested bands are found too; a band without a match keeps its
                    ' current member.
                    Dim newVal = bands.Descendants.FirstOrDefault(Function(node) node.GetAttribute("Name") = reportBand.Name)
                    If newVal IsNot Nothing Then
                        setValueService.SetValue(reportBand, Function(b) b.DataMember, newVal.GetAttribute("DataMember"))
                    End If
                End If
            Next

            Dim calculatedFields = printableReport.Layout.Root.GetChild("CalculatedFields")
            For Each field In dxReport.CalculatedFields
                setValueService.SetValue(field, Function(f) f.DataSource, dxReport.DataSource)
                Dim newVal = calculatedFields.Descendants.FirstOrDefault(Function(node) node.GetAttribute("Name") = field.Name)
                If newVal IsNot Nothing Then
                    setValueService.SetValue(field, Function(b) b.DataMember, newVal.GetAttribute("DataMember"))
                End If
            Next

        End Sub

    End Module

End Namespace
