Imports TelbeFen.Common.Exceptions

Namespace Tools
''' <summary>
''' Text, list, URL and Word document helpers used by the assigned units.
''' </summary>
Public Class Common


#Region "Enumeration"
    Private Enum enuExceptionNumber
        Common_countCharInText_Error = 22372657                        ' Code erreur de l'appel à l'API countCharInText
        Common_ListEquals_Error = 22372666                             ' Code erreur de l'appel à l'API ListEquals
    End Enum
#End Region

    ''' <summary>
    ''' Convertit le séparateur décimal d'un nombre selon le CurrentCulture du système.
    ''' </summary>
    Function convertDecimalSeparator(ByVal decimalNumber As String) As String
        Dim losDecimalSeparator As String = String.Empty

        losDecimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Return decimalNumber.Replace(".", losDecimalSeparator)
    End Function

    ''' <summary>
    ''' Compte le nombre d'occurence d'un caractère dans un texte.
    ''' </summary>
    ''' <param name="text">Texte à analyser</param>
    ''' <param name="character">Caractère à compter</param>
    ''' <returns>Le nombre d'occurence du caractère contenu dans le texte</returns>
    Public Function countCharInText(ByVal text As String, ByVal character As Char) As Integer
        Dim loCurrentChar As Char
        Dim liNumLetters As Integer = 0
        Dim lsLetters(-1) As Char

        TraceHelp.DebutTrace(Me.GetType.ToString, "countCharInText")
        Try
            lsLetters = text.ToCharArray()
            For Each loCurrentChar In lsLetters
                If loCurrentChar = character Then
                    liNumLetters += 1
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText", liNumLetters.ToString)
            Return liNumLetters
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant le comptage du nombre de caractère dans un texte", ex)
            loEx.ErrorNumber = enuExceptionNumber.Common_countCharInText_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
            Throw loEx
        End Try
    End Function

    ''' <summary>
    ''' Retourne le titre du document 
    ''' </summary>
    ''' <param name="document">le document</param>
    ''' <returns>le titre du document</returns>
    Public Function GetTitleDocument(ByVal document As Microsoft.Office.Interop.Word.Document) As String
        Dim oProperties As Object
        Dim lsTitleValue As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetTitleDocument")

        Try
            ' BuiltInDocumentProperties is a late-bound COM collection, so its item and value are
            ' reached through reflection rather than typed members.
            oProperties = document.BuiltInDocumentProperties.GetType().InvokeMember("item", Reflection.BindingFlags.GetProperty, Nothing, document.BuiltInDocumentProperties, {Microsoft.Office.Interop.Word.WdBuiltInProperty.wdPropertyTitle})
            lsTitleValue = oProperties.GetType().InvokeMember("value", Reflection.BindingFlags.GetProperty, Nothing, oProperties, New Object() {})

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "GetTitleDocument", "Titre du document = " & lsTitleValue)

            Return lsTitleValue
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType.ToString, "GetTitleDocument", """")
            Return String.Empty
        End Try
    End Function

    Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths As String()) As String
        Dim lsUrl As String = baseUrl
        Dim lsChar As Char = "/"

        TraceHelp.DebutTrace(Me.GetType.ToString, "CombineUrl")

        ' All trailing "/" characters are removed first, then all trailing "\" characters, so the
        ' base never ends in a doubled separator.
        lsUrl = lsUrl.TrimEnd("/").TrimEnd("\")

        ' A relative or malformed base makes the Uri constructor throw UriFormatException. The
        ' scheme is read from the untrimmed base.
        Dim loTest As New Uri(baseUrl)
        If loTest.Scheme = Uri.UriSchemeFile Then
            lsChar = "\"
        End If

        For Each Path As String In paths
            ' Only leading separators of each segment are removed. Trailing ones are kept.
            lsUrl = String.Format("{0}{2}{1}", lsUrl, Path.TrimStart(lsChar), lsChar)
        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "CombineUrl")
        Return lsUrl
    End Function

    ''' <summary>
    ''' An out-of-range start or length gives an empty string, not a partial result. For example,
    ''' ("abc", 1, 5) gives "". A Nothing text still throws.
    ''' </summary>
    Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        Try
            Return text.Substring(startIndex, length)
        Catch ex As ArgumentOutOfRangeException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Compare deux listes (OPTIMISE)
    ''' </summary>
    ''' <param name="sort">True si les listes devront être affichées dans le même ordre</param>
    Public Function ListEquals(ByVal list1 As List(Of String), ByVal list2 As List(Of String), ByVal sort As Boolean) As Boolean
        Dim i As Integer = 0
        Dim liNumChecked As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "ListEquals")
        Try

            ' Si l'une des deux listes est nulle, on quitte
            If list1 Is Nothing Or list2 Is Nothing Then
                Return False
            End If

            ' Si l'une des listes à une taille différente de l'autre liste alors on quitte 
            If list1.Count <> list2.Count Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals", "False")
                Return False
            End If

            ' si on dois les trié alors la comparaison va être direct sinon on devra comparer tous les objets entre eux 
            If sort Then

                For i = 0 To list1.Count - 1
                    ' Items are compared through ToString, so a Nothing item throws and is
                    ' reported with the ListEquals error number.
                    If list1.Item(i).ToString <> list2.Item(i).ToString Then
                        Trace.TraceInformation("Objet n° : " & i)
                        TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals", "False")
                        Return False
                    End If
                Next

            Else

                Dim lbUsed(list2.Count - 1) As Boolean

                ' Parcours de list1
                For i = 0 To list1.Count - 1

                    ' Parcours de list 2
                    For j As Integer = 0 To list2.Count - 1
                        If Not lbUsed(j) AndAlso list1.Item(i).ToString = list2.Item(j).ToString Then
                            lbUsed(j) = True
                            liNumChecked += 1
                            Exit For
                        End If
                    Next

                Next

                ' liNumChecked counts the items of list1 that found a match in list2.
                If liNumChecked <> list1.Count Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals", "False")
                    Return False
                End If

            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals", "True")
            Return True
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant l'appel ListEquals de la classe Common", ex)
            loEx.ErrorNumber = enuExceptionNumber.Common_ListEquals_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ListEquals")
            Throw loEx
        End Try
    End Function

    ''' <summary>
    ''' Permet de rediriger la page du document vers la valeure indiquée 
    ''' </summary>
    ''' <param name="numPage">Valeur de défilement</param>
    Sub PageScroll(ByVal numPage As Object)
        Try
            ' numPage is passed as Word's Down argument, with Up left out through Missing.Value.
            ' Any failure, for example when there is no active window, is ignored.
            My.Component.ApplicationManager.Application.ActiveWindow.PageScroll(numPage, System.Reflection.Missing.Value)
        Catch
        End Try
    End Sub
End Class
End Namespace
