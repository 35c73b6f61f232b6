Imports TelbeFen.Common

Namespace Tools
    ''' <summary>
    ''' Contrôle propre à PowerPoint 2013 : le thème Facette (et ses variantes, qui n'en changent que
    ''' les couleurs) se reconnaît à ses polices de titre et de corps.
    ''' </summary>
    Partial Public Class OfficeTheme

        ''' <summary>
        ''' Vérifie si un thème est le thème Facette ou une de ses variantes
        ''' </summary>
        ''' <param name="theme">Le thème à contrôler</param>
        ''' <returns>True si les polices latines majeure et mineure sont celles de Facette</returns>
        Public Function isFacetteTheme(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean
            Const facetteFont As String = "Trebuchet MS"
            TraceHelp.DebutTrace(Me.GetType().ToString(), "isFacetteTheme")
            Try
                Dim isFacette As Boolean = theme.ThemeFontScheme.MajorFont.Item(Microsoft.Office.Core.MsoFontLanguageIndex.msoThemeLatin).Name = facetteFont AndAlso
                    theme.ThemeFontScheme.MinorFont.Item(Microsoft.Office.Core.MsoFontLanguageIndex.msoThemeLatin).Name = facetteFont
                TraceHelp.FinTrace(Me.GetType().ToString(), "isFacetteTheme", isFacette.ToString())
                Return isFacette
            Catch ex As Exception
                Dim anEx As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction isFacetteTheme du module OfficeTheme", ex)
                anEx.ErrorNumber = 64510063
                TraceHelp.FinTrace(Me.GetType().ToString(), "isFacetteTheme")
                Throw anEx
            End Try
        End Function

    End Class
End Namespace
