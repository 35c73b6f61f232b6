' Helper methods for the Word component: decimal-separator conversion, URL joining, character
' counting, a bounded substring, list comparison, reading a document's built-in title, and
' scrolling the active Word window. Four methods call TraceHelp.DebutTrace on entry and FinTrace
' on exit, so the trace indent rises and falls with each call. countCharInText and ListEquals
' rethrow a WindowsApplicationException unchanged and wrap any other error in one tagged with an
' enuExceptionNumber value. GetTitleDocument, safeSubstring and PageScroll swallow errors and
' return an empty result or do nothing.
Imports System.Globalization
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Word

Namespace Tools

Public Class Common

    ''' <summary>
    ''' Numbers put on ErrorNumber of wrapped exceptions so a caller can tell which method failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        Common_countCharInText_Error = 74522415
        Common_ListEquals_Error = 74522416
    End Enum

#Region "Method"

    Public Function convertDecimalSeparator(ByVal decimalNumber As String) As String
        Dim separator As String = String.Empty
        separator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' Only "." is replaced, so with a comma culture "3.5" becomes "3,5", while under a dot
        ' culture the text comes back unchanged.
        Return decimalNumber.Replace(".", separator)
    End Function

    Public Function countCharInText(ByVal text As String, ByVal character As Char) As Integer
        Dim result As Integer = 0
        Dim chars() As Char = New Char() {}

        TraceHelp.DebutTrace(Me.GetType().ToString(), "countCharInText")
        Try
            ' A null text throws here and reaches the general catch, so the caller gets the
            ' numbered exception rather than a NullReferenceException.
            chars = text.ToCharArray()
            For Each c As Char In chars
                If c = character Then
                    result = result + 1
                End If
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "countCharInText", result.ToString())

            Return result
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "countCharInText")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le comptage du nombre de caractère dans un texte", ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_countCharInText_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "countCharInText")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' Get the title document  
    ''' </summary>
    ''' <param name="document"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTitleDocument(ByVal document As Document) As String
        Dim titre As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetTitleDocument")
        Try
            ' BuiltInDocumentProperties is reached late-bound, so Item and Value are read through
            ' InvokeMember rather than typed calls; any failure on this path ends in the catch and
            ' yields an empty string.
            Dim builtIn As Object = document.BuiltInDocumentProperties.GetType().InvokeMember("item", BindingFlags.GetProperty, Nothing, document.BuiltInDocumentProperties, New Object() {WdBuiltInProperty.wdPropertyTitle})
            titre = CStr(builtIn.GetType().InvokeMember("value", BindingFlags.GetProperty, Nothing, builtIn, New [Object]() {}))
            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetTitleDocument", "Titre du document = " & titre)
            Return titre
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetTitleDocument", """")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Combine une url et des paths
    ''' </summary>
    ''' <param name="baseUrl">L'url de base</param>
    ''' <param name="paths">Correspond aux différentes sections à ajouter à l'url de base</param>
    ''' <returns>L'url complète correctement formatée</returns>
    ''' <remarks></remarks>
    Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths() As String) As String
        Dim url As String = baseUrl
        Dim seperator As Char = "/"
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CombineUrl")
        url = url.TrimEnd("/").TrimEnd("\")

        ' Init
        Dim urlBase As New Uri(baseUrl)
        ' File URIs are joined with "\" and all others with "/"; a relative or malformed base
        ' makes the Uri constructor throw, and nothing here catches it.
        If urlBase.Scheme = Uri.UriSchemeFile Then
            seperator = "\"
        End If

        For Each path As String In paths
            url = String.Format("{0}{2}{1}", url, path.TrimStart(seperator), seperator)
        Next path

        TraceHelp.FinTrace(Me.GetType().ToString(), "CombineUrl")
        Return url
    End Function

    Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        Try
            ' A start or length past the end gives an empty string, not a shorter piece: ("abc",
            ' 1, 5) returns "".
            Return text.Substring(startIndex, length)
        Catch ex As ArgumentOutOfRangeException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' With sort True, the lists must already be in the same order, because items are compared
    ''' position by position. With sort False, each item of list1 only has to appear somewhere in
    ''' list2 not matched yet. A match is used up, so ["a","a"] and ["a","b"] differ. Items are
    ''' compared by their ToString value.
    ''' </summary>
    Public Function ListEquals(ByVal list1 As List(Of String), ByVal list2 As List(Of String), ByVal sort As Boolean) As Boolean
        Dim result As Integer = 0
        TraceHelp.DebutTrace(Me.GetType().ToString(), "ListEquals")
        Try
            If list1 Is Nothing Or list2 Is Nothing Then
                Return False
            End If
            ' Because the counts are equal here, matching every list1 item in the unordered pass
            ' also means every list2 item was used.
            If list1.Count <> list2.Count Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals", "False")
                Return False
            End If

            If sort Then
                For i As Integer = 0 To list1.Count - 1
                    If list1.Item(i).ToString <> list2.Item(i).ToString Then
                        Trace.TraceInformation("Objet n° : " & i)
                        TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals", "False")
                        Return False
                    End If
                Next i
            Else
                ' Marks list2 positions already paired so that duplicates match one to one; the
                ' nested loops cost list1.Count times list2.Count comparisons.
                Dim used(list2.Count - 1) As Boolean
                For i As Integer = 0 To list1.Count - 1
                    For j As Integer = 0 To list2.Count - 1
                        If Not used(j) AndAlso list1.Item(i).ToString = list2.Item(j).ToString Then
                            used(j) = True
                            result = result + 1
                            Exit For
                        End If
                    Next j
                Next i
                ' Trace: ["a","b"] against ["b","a"] pairs a with j=1 and b with j=0, result is 2,
                ' so the lists are equal.
                If result <> list1.Count Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals", "False")
                    Return False
                End If
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals", "True")
            Return True
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant l'appel ListEquals de la classe Common", ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_ListEquals_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "ListEquals")
            Throw newEx
        End Try

    End Function

    Public Sub PageScroll(ByVal numPage As Object)
        Try
            Dim activeWind As Window = My.Component.ApplicationManager.Application.ActiveWindow
            Dim missing As Object = System.Reflection.Missing.Value
            ' numPage is passed as the Down argument and Missing as Up; any error, such as having
            ' no active window, is ignored.
            activeWind.PageScroll(numPage, missing)
        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class
End Namespace
