Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions

Namespace Tools
''' <summary>
''' Classe permettant de récupérer et d'effectuer des traitements sur les objectTheme de word
''' </summary>
Public Class OfficeTheme
    Private Enum enuExceptionNumber
        OfficeTheme_isEqualArrayPropertiesTheme_Error = 22372588
        OfficeTheme_PropertyTheme_Error = 22372632
    End Enum

    ''' <summary>
    ''' This is the default property, so an instance indexed by a theme returns the PropertyTheme
    ''' array.
    ''' </summary>
    Default Public ReadOnly Property getPropertiesTheme(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Array
        Get
            Return Me.PropertyTheme(theme)
        End Get
    End Property

    ''' <summary>
    ''' routine qui teste l'égalité entre 2 tableaux de propriétés theme
    ''' </summary>
    Public Function isEqualArrayPropertiesTheme(ByVal array1 As Array, ByVal array2 As Array) As Boolean

        ' Both arrays must have the PropertyTheme shape: index 0 holds at least 12 color strings,
        ' and indexes 1 and 2 hold at least 3 font names each. Values are compared as text. Any
        ' shape mismatch or Nothing entry ends up as a wrapped exception.
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme")

        Try

            For i As Integer = 0 To 2

                If i = 0 Then

                    For j As Integer = 0 To 11

                        If CType(array1.GetValue(i), Array).GetValue(j).ToString <> CType(array2.GetValue(i), Array).GetValue(j).ToString Then

                            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme", "False")

                            Return False

                        End If

                    Next

                Else

                    For j As Integer = 0 To 2

                        If CType(array1.GetValue(i), Array).GetValue(j).ToString <> CType(array2.GetValue(i), Array).GetValue(j).ToString Then

                            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme", "False")

                            Return False

                        End If

                    Next

                End If

            Next

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme", "True")

            Return True

        Catch ex As WindowsApplicationException

            ' An exception that is already wrapped passes through unchanged, so the first error
            ' number is kept.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme")

            Throw

        Catch ex As Exception

            ' Any other failure is wrapped and given this method's error number.
            Dim anException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools-OfficeTheme", ex)

            anException.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error

            Trace.TraceError("Error : " & anException.ToString)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isEqualArrayPropertiesTheme")

            Throw anException

        End Try

    End Function

    ''' <summary>
    ''' Retourne les propriétés theme pour chaque theme featue dans Word
    ''' </summary>
    ''' <param name="oTheme">theme : Couleurs, polices majeurs, polices minneurs</param>
    ''' <returns>Un tableau de propriétés pour chaque theme featué dans Word</returns>
    Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

        Dim FontLang As MsoFontLanguageIndex
        Dim ColorSchemeIndex As MsoThemeColorSchemeIndex
        ' The arrays are one slot larger than what is filled. Color slot 12 and font slot 3 stay
        ' Nothing and are never compared.
        Dim color(12) As String
        Dim majorFontLang(3) As String
        Dim minorFontLang(3) As String
        Dim tArray As Array

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PropertyTheme")

        Try

            'récupère les couleurs du thème
            For ColorSchemeIndex = 0 To 11 Step 1

                ' Office collections are 1-based, hence the +1. Each entry is the color's RGB
                ' value as text.
                color(ColorSchemeIndex) = oTheme.ThemeColorScheme.Colors(ColorSchemeIndex + 1).RGB.ToString

            Next

            'récupère les polices majeurs et mineurs
            For FontLang = 0 To 2 Step 1

                ' Items 1 to 3 of the font scheme are read. The enum loop variable serves only as
                ' an index.
                majorFontLang(FontLang) = oTheme.ThemeFontScheme.MajorFont.Item(FontLang + 1).Name

            Next

            For FontLang = 0 To 2 Step 1

                minorFontLang(FontLang) = oTheme.ThemeFontScheme.MinorFont.Item(FontLang + 1).Name

            Next

            ' The result layout is (0) colors, (1) major fonts, (2) minor fonts.
            ' isEqualArrayPropertiesTheme reads the array in this order.
            tArray = Array.CreateInstance(GetType(Object), 3)

            tArray.SetValue(color, 0)
            tArray.SetValue(majorFontLang, 1)
            tArray.SetValue(minorFontLang, 2)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PropertyTheme", "tArray")

            Return tArray

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PropertyTheme")

            Throw

        Catch ex As Exception

            Dim anException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools-OfficeTheme", ex)

            anException.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error

            Trace.TraceError("Error : " & anException.ToString)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PropertyTheme")

            Throw anException

        End Try

    End Function

End Class
End Namespace
