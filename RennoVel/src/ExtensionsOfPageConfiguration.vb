' Extension methods that turn a stored page configuration into System.Drawing.Printing margins and
' a paper kind.
Imports System.Drawing.Printing
Imports Sydadex.Common
Imports Sydadex.Sql

Public Module ExtensionsOfPageConfiguration

    <Runtime.CompilerServices.Extension>
    Public Function GetMargins(pageConfig As IPageConfiguration) As Margins
        Return New Margins(pageConfig.MarginLeft, pageConfig.MarginRight, pageConfig.MarginTop, pageConfig.MarginBottom)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetPaperKind(pageConfig As IPageConfiguration) As PaperKind
        ' Null-propagating, so the enum conversion is skipped when the configuration or its paper
        ' kind name is null.
        Return pageConfig?.PaperKind?.ToEnum(Of PaperKind)
    End Function

End Module
