' Shows a format picker that hides the image and duration groups and cuts the basic group down to
' its primary-key format. Show returns the Format property when the window reports success and
' Nothing otherwise.
Imports Sydadex.Common
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Paneles
Imports Sydadex.Sql

Namespace View
Public Class PanelLabelFormatSelection
    Inherits Paneles.PanelBase

    ''' <summary> Formato Devuelto </summary>
    Public Property Format As IFormat

    Private Sub New()
        MyBase.New(Sydadex.Common.Language.Literals.FormatSelection)

        InitializeComponent()

        CustomizeFormatSelector()

        DataContext = New Clon(Me)

        AcceptIconVisible = False
        IsHeightSizable = False
        IsWidthSizable = False

    End Sub
    ''' <summary>
    ''' Must run after InitializeComponent, because it uses formatSelector.
    ''' </summary>
    Private Sub CustomizeFormatSelector()


        formatSelector.ViewModel.ChangeFormatGroupVisibility(GetType(ImageFormat), False)
        formatSelector.ViewModel.ChangeFormatGroupVisibility(GetType(DurationFormat), False)

        Dim selectormodel = formatSelector.ViewModel.GetGroupViewModel(GetType(BasicFormat))
        ' If no primary-key format is found, formato is Nothing and the group keeps only that
        ' single entry.
        Dim formato = selectormodel.Formatos.FirstOrDefault(Function(fmt) TypeOf fmt.Format Is BasicFormat AndAlso fmt.Format.Cast(Of BasicFormat).FormatType = BasicFormatTypes.PrimaryKey)
        selectormodel.Formatos = {formato}
    End Sub


    Public Shared Function Show() As IFormat
        Dim panel As New PanelLabelFormatSelection
        ' Format is read only when MostrarVentana returns True.
        If VentanaBase.MostrarVentana(panel) Then
            Return panel.Format
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
