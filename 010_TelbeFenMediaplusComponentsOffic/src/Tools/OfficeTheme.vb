Imports TelbeFen.Common

Namespace Tools
    ''' <summary>
    ''' Checks an Office theme's 12 colours and its major and minor font names. It compares them
    ''' either against the charter values in isThemeOK or between two property arrays built by
    ''' PropertyTheme.
    ''' </summary>
    Public Class OfficeTheme

#Region "Fields"

        Private arrayOfficeTheme As Array = Nothing

#End Region

#Region "Properties"

        ''' <summary>
        ''' Every read builds a new array from the theme; nothing is cached.
        ''' </summary>
        Default ReadOnly Property getPropertiesTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

            Get
                Return PropertyTheme(oTheme)
            End Get

        End Property
#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Vérifier si les deux tableaux passés en arguments 
        ''' contiennent les mêmes propriétés pour les thèmes d'Office
        ''' </summary>
        ''' <param name="array1">Tableau pour les propriétés d'un thème</param>
        ''' <param name="array2">Tableau pour les propriétés d'un thème</param>
        ''' <returns>Valeur bouleenne</returns>
        Public Function isEqualArrayPropertiesTheme(ByVal array1 As Array, ByVal array2 As Array) As Boolean
            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")

            Try

                ' Expects arrays shaped like PropertyTheme's result. Element 0 holds the colours,
                ' read at indexes 0 to 11, and elements 1 and 2 hold fonts, read at 0 to 2. Values
                ' are compared as strings, so a missing entry throws and is wrapped below.
                For i As Integer = 0 To 2
                    If i = 0 Then
                        For j As Integer = 0 To 11
                            'Comparer les propriétés des thèmes
                            If (CType(array1.GetValue(i), Array)).GetValue(j).ToString() _
                                <> (CType(array2.GetValue(i), Array)).GetValue(j).ToString() Then

                                'Fin Trace 
                                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "False")

                                Return False

                            End If

                        Next

                    Else

                        For j As Integer = 0 To 2
                            'Comparer les propriétés des thèmes
                            If (CType(array1.GetValue(i), Array)).GetValue(j).ToString() _
                                <> (CType(array2.GetValue(i), Array)).GetValue(j).ToString() Then

                                'Fin Trace 
                                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "False")

                                Return False

                            End If

                        Next

                    End If

                Next

            Catch ex As Exceptions.WindowsApplicationException

                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")
                ' Exceptions that are already WindowsApplicationException are rethrown unchanged,
                ' so they are never wrapped twice.
                Throw

            Catch ex As Exception

                ' Any other failure, such as a Nothing entry or a shorter array, becomes a
                ' WindowsApplicationException carrying this method's error number.
                Dim anEx As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction isEqualArrayPropertiesTheme du module OfficeTheme", ex)
                anEx.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")
                Throw anEx

            End Try

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "True")

            Return True

        End Function

        ''' <summary>
        ''' Vérifie si un thème respecte la charte graphique
        ''' </summary>
        ''' <param name="theme">Le thème à comparer</param>
        ''' <returns>retournz True si le thème correspond à la charte</returns>
        Public Function isThemeOK(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean

            'Tableaux des données correspondant au thème de la charte dans une installation standard d'Office
            Dim arrayDefault As Integer() = {&H0, &HFFFFFF, &H946114, &HF4DB76, &H612F05, &H820EA5, &H7C9614, &H1F9E6A, &H377DE8, &H2423C6, &H462E0D, &H956A35}

            Dim defaultfont() As String = {"Century Gothic", "", ""}
            ' Both names refer to the same array, so a change made through one also changes the
            ' minor-font values.
            Dim defaultfontMinor() As String = defaultfont

            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "isThemeOK")

            Try

                'Test des couleurs du thème
                For tcs As Microsoft.Office.Core.MsoThemeColorSchemeIndex = 1 To 12
                    ' Colour scheme indexes start at 1: colour tcs is compared with
                    ' arrayDefault(tcs - 1), e.g. colour 3 with arrayDefault(2).
                    If theme.ThemeColorScheme.Colors(tcs).RGB <> arrayDefault(CInt(tcs) - 1) Then

                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK", "False")

                        Return False

                    End If

                Next

                'Test des fonts Autres Langues
                For tfn As Microsoft.Office.Core.MsoFontLanguageIndex = 1 To 3
                    ' Font language indexes 1 to 3 map to defaultfont entries 0 to 2. Major and
                    ' minor fonts must both match all three entries.
                    If theme.ThemeFontScheme.MajorFont.Item(tfn).Name <> defaultfont(CInt(tfn) - 1) Then

                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK", "False")

                        Return False

                    End If

                Next

                For tfm As Microsoft.Office.Core.MsoFontLanguageIndex = 1 To 3
                    If theme.ThemeFontScheme.MinorFont.Item(tfm).Name <> defaultfontMinor(CInt(tfm) - 1) Then

                        'Fin Trace 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK", "False")

                        Return False

                    End If

                Next

            Catch ex As Exceptions.WindowsApplicationException

                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK")
                Throw

            Catch ex As Exception

                Dim anEx As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction isThemeOK du module OfficeTheme", ex)
                anEx.ErrorNumber = enuExceptionNumber.OfficeTheme_isThemeOK_Error
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK")
                Throw anEx

            End Try

            'Fin Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "isThemeOK", "True")

            Return True

        End Function

        ''' <summary>
        ''' Récupérer tous les propriétés d'un thème
        ''' </summary>
        ''' <param name="theme">Le thème d'office</param>
        ''' <returns>Retourner un array contenant les couleurs,
        ''' les polices majeures et les polices mineures du thème</returns>
        Private Function PropertyTheme(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Array
            'Debut Trace 
            TraceHelp.DebutTrace(Me.GetType().ToString(), "PropertyTheme")

            ' VB array bounds are upper bounds: 13 colour slots and 4 font slots. The last slot of
            ' each stays Nothing and is never compared.
            Dim arrayColor(12) As String
            Dim arrayMajorFont(3) As String
            Dim arrayMinorFont(3) As String


            'Parcourir les couleur du theme 
            ' et les stocker dans un array
            Try
                For tcs As Microsoft.Office.Core.MsoThemeColorSchemeIndex = 0 To 11
                    ' tcs + 1 turns 0-based slots into 1-based scheme indexes, so slot 0 holds
                    ' colour 1. RGB is stored as its decimal text.
                    arrayColor(CInt(tcs)) = theme.ThemeColorScheme.Colors(tcs + 1).RGB.ToString()

                Next

                For tfn As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    arrayMajorFont(CInt(tfn)) = theme.ThemeFontScheme.MajorFont.Item(tfn + 1).Name

                Next

                For tfm As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    arrayMinorFont(CInt(tfm)) = theme.ThemeFontScheme.MinorFont.Item(tfm + 1).Name

                Next


                ' Layout read by isEqualArrayPropertiesTheme: 0 colours, 1 major fonts, 2 minor
                ' fonts.
                Dim themeProperties As Array = Array.CreateInstance(GetType(Object), 3)

                themeProperties.SetValue(arrayColor, 0)
                themeProperties.SetValue(arrayMajorFont, 1)
                themeProperties.SetValue(arrayMinorFont, 2)

                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme", "Tableau des propriétés")

                'Retourner un array 
                ' contenant les propriétés du thème

                Return themeProperties

            Catch ex As Exceptions.WindowsApplicationException

                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme")
                Throw

            Catch ex As Exception

                Dim anEx As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction PropertyTheme du module OfficeTheme", ex)
                anEx.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
                'Fin Trace 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme")
                Throw anEx

            End Try

        End Function

#End Region

#Region "Enumérations locales"
        ''' <summary>
        ''' Each method has its own error number, and the numbers must stay distinct.
        ''' </summary>
        Private Enum enuExceptionNumber
            OfficeTheme_isEqualArrayPropertiesTheme_Error = 64510060
            OfficeTheme_isThemeOK_Error = 64510061
            OfficeTheme_PropertyTheme_Error = 64510062
        End Enum
#End Region

    End Class
End Namespace
