' Helpers for an Excel interop add-in: they check ranges for error codes or empty cells, and adapt
' decimal points, list separators and formula text to the culture held by
' My.Component.ApplicationManager. They also join URL segments, detect hidden workbook windows and
' simplify signs and one pair of parentheses in formula strings. The methods share no state. Most
' wrap their work in a TraceHelp.DebutTrace/FinTrace pair, and several swallow exceptions and
' return a default. SimplifiedFormula runs SimplifiedSigns before and after removing parentheses,
' and ConvertListSeparator depends on GetListSeparator.
Imports System.Threading
Imports System.Globalization
Imports TelbeFen.Common.Log
Imports Microsoft.Office.Interop.Excel

Namespace Tools
    Public Class Common
        ''' <summary>
        ''' Each member is matched against the Int32 that a cell's Value or Value2 returns for an
        ''' error cell.
        ''' </summary>
        Public Enum XLCVErr
            ErrDiv0 = -2146826281
            ErrNA = -2146826246
            ErrName = -2146826259
            ErrNull = -2146826288
            ErrNum = -2146826252
            ErrRef = -2146826265
            ErrValue = -2146826273
        End Enum

#Region "is Empty/Error"

        ''' <summary>
        ''' Returns True at the first cell whose Value2 is an Int32. Interop returns ordinary
        ''' numbers as Double, so any Int32 marks an error cell of any kind. An empty range returns
        ''' False.
        ''' </summary>
        Public Function IsXLCVErr(ByVal range As Range) As Boolean
            For Each cell As Object In range
                If TypeOf CType(cell, Range).Value2 Is Int32 Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same scan, but reads Value and compares it to one chosen code, so other errors in the
        ''' range are ignored.
        ''' </summary>
        Public Function IsXLCVErr(ByVal range As Range, ByVal whichError As XLCVErr) As Boolean
            For Each cell As Range In range
                Dim Value = cell.Value()
                If TypeOf Value Is Int32 Then
                    If CType(Value, Int32) = whichError Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' True as soon as any single cell is empty, not only when all are; an empty range returns
        ''' False.
        ''' </summary>
        Public Function IsXLEmpty(ByVal range As Range) As Boolean
            For Each cell As Range In range
                If cell.Value Is Nothing Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The result depends only on whether reading Value or converting it to String throws. A
        ''' multi-cell range yields an array, whose String conversion throws, so it also returns
        ''' True.
        ''' </summary>
        Public Function IsErrorValue(ByVal range As Range) As Boolean
            Dim result As String = String.Empty
            TraceHelp.DebutTrace(Me.GetType.ToString, "isErrorValue")
            Try
                ' The FinTrace call is repeated in the Catch because the Return there leaves
                ' before the closing trace.
                result = range.Value
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue")
                Return True
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue")
            Return False
        End Function

        ''' <summary>
        ''' Reads "Last Print Date" through late-bound InvokeMember calls on
        ''' BuiltinDocumentProperties. The result is True only when both the item and its value can
        ''' be read.
        ''' </summary>
        Public Function IsPrintViewActive(ByVal workbook As Workbook) As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isPrintViewActive")
            Try
                Dim lastPrintedDateProperty = workbook.BuiltinDocumentProperties.GetType().InvokeMember("item", Reflection.BindingFlags.GetProperty, Nothing, workbook.BuiltinDocumentProperties, New Object() {"Last Print Date"})
                Dim lastPrintedDate = lastPrintedDateProperty.GetType().InvokeMember("value", Reflection.BindingFlags.GetProperty, Nothing, lastPrintedDateProperty, New Object() {}).ToString()
            Catch
                ' On ne fait rien, et continuons. Ce cas se produit par exemple si le document n'a pas été enregistré.
                TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive")
                Return False
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive")
            Return True
        End Function

#End Region
#Region "Decimal separator"

        ''' <summary>
        ''' Treats '.' as the source decimal point and replaces every occurrence, so "1.5" becomes
        ''' "1,5" under a comma culture. The culture comes from ApplicationManager, not the thread.
        ''' </summary>
        Public Function ConvertDecimalWithCurrentCulture(ByVal decimalString As String) As String
            Return decimalString.Replace(".", My.Component.ApplicationManager.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End Function

        ''' <summary>
        ''' Same replacement using the calling thread's culture, which may differ from
        ''' ApplicationManager.CurrentCulture.
        ''' </summary>
        Public Function ConvertDecimalWithThreadCulture(ByVal decimalString As String) As String
            Return decimalString.Replace(".", Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End Function

#End Region
#Region "List separator"

        Public Function GetListSeparator() As String
            Dim decimalSeparator As String = String.Empty
            Dim listSeparator As String = String.Empty
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetListSeparator")

            decimalSeparator = My.Component.ApplicationManager.CurrentCulture.NumberFormat.NumberDecimalSeparator
            listSeparator = My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator

            ' Keeps formula arguments separable when the culture uses ',' for both. For example,
            ' decimal "," with list "," gives ";", while decimal "." with list "," keeps ",".
            If decimalSeparator = listSeparator AndAlso decimalSeparator = "," Then
                listSeparator = ";"
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "GetListSeparator")
            Return listSeparator
        End Function

        Public Function ConvertListSeparator(ByVal formula As String) As String
            Dim listSeparator As String = GetListSeparator()
            ' Both ';' and ',' become the culture separator, including any inside quoted text.
            ' With ";" as separator, "SUM(A1,B1)" becomes "SUM(A1;B1)".
            Return formula.Replace(";", listSeparator).Replace(",", listSeparator)
        End Function

#End Region
#Region "Url"

        Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths() As String) As String
            ' Trailing '/' and '\' are trimmed from the base so each join adds exactly one
            ' separator.
            CombineUrl = baseUrl

            Dim sep As Char = "/"c
            CombineUrl = CombineUrl.TrimEnd("/"c).TrimEnd("\"c)
            ' The separator follows the base's scheme, so file URIs join with '\'. A relative or
            ' malformed baseUrl makes the Uri constructor throw.
            Dim uri As New Uri(baseUrl)
            If uri.Scheme = Uri.UriSchemeFile Then
                sep = "\"c
            End If
            For Each node As String In paths
                CombineUrl = String.Format("{0}{2}{1}", CombineUrl, node.TrimStart(sep), sep)
            Next
        End Function

#End Region
#Region "formule + culture "

        Public Function GetFormulaByLanguage(ByVal resx As String) As String
            ' resx holds one formula variant per language separated by ';', and FormulaCulture
            ' picks the index. Commas in the chosen variant are then localised. An index past the
            ' last variant throws IndexOutOfRangeException.
            Return resx.Split(";"c)(My.Component.ApplicationManager.FormulaCulture).Replace(",", My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator)
        End Function

#End Region


        ''' <summary>
        ''' With no name, any hidden window in any open workbook returns True. With a name, only
        ''' windows of the workbook with that exact name are checked. Any exception returns False.
        ''' </summary>
        Public Function IsHiddenWindow(Optional ByVal workbookName As String = "") As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "IsHiddenWindow")
            Try
                For Each workbook As Microsoft.Office.Interop.Excel.Workbook In My.Component.ApplicationManager.Application.Workbooks
                    If workbookName = "" Then
                        For Each window As Microsoft.Office.Interop.Excel.Window In workbook.Windows
                            If window.Visible = False Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "IsHiddenWindow")
                                Return True
                            End If
                        Next
                    Else
                        If workbook.Name = workbookName Then
                            For Each window As Microsoft.Office.Interop.Excel.Window In workbook.Windows
                                If window.Visible = False Then
                                    TraceHelp.FinTrace(Me.GetType.ToString, "IsHiddenWindow")
                                    Return True
                                End If
                            Next
                        End If

                    End If
                Next
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "IsHiddenWindow")
            Return False
        End Function

#Region "simplified formula + sign"
        Public Function SimplifiedSigns(ByVal formula As String) As String
            TraceHelp.DebutTrace(Me.GetType.ToString, "simplifiedSigns")
            Try
                ' Loops because one pass can create new pairs. For example, "1---2" becomes
                ' "1+-2", then "1-2".
                While formula.Contains("=+") Or formula.Contains("++") Or formula.Contains("+-") Or formula.Contains("-+") Or formula.Contains("--")
                    formula = formula.Replace("=+", "=").Replace("++", "+").Replace("+-", "-").Replace("-+", "-").Replace("--", "+")
                End While
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "simplifiedSigns")
            Return formula
        End Function

        Public Function SimplifiedFormula(ByVal formula As String) As String
            Dim beginParentheses As Int32 = 0
            Dim endParentheses As Int32 = 0
            Dim textFormula As String = ""
            Dim textParentheses As String = ""
            Dim textEndFormula As String = ""

            TraceHelp.DebutTrace(Me.GetType.ToString, "simplifiedFormula")
            Try
                formula = SimplifiedSigns(formula)
                ' Acts only when there is exactly one '(' and one ')'; otherwise only signs are
                ' simplified.
                If formula.Contains("(") And formula.Contains(")") Then
                    beginParentheses = formula.IndexOf("(")
                    endParentheses = formula.IndexOf(")")
                    ' A pair touched by *, / or ^ (or % after it) is kept: removing it would change the value.
                    If (formula.LastIndexOf("(") = beginParentheses And formula.LastIndexOf(")") = endParentheses) AndAlso (beginParentheses = 0 OrElse "*/^".IndexOf(formula.Chars(beginParentheses - 1)) < 0) AndAlso (endParentheses + 1 >= formula.Length OrElse "*/^%".IndexOf(formula.Chars(endParentheses + 1)) < 0) Then
                        'stock la formule avant le premier parenthese
                        textFormula = formula.Substring(0, beginParentheses)
                        ' The length, end - begin - 1, is the inner text. If ')' comes before '(',
                        ' it is negative, Substring throws, and the catch returns the
                        ' sign-simplified formula.
                        textParentheses = formula.Substring(beginParentheses + 1, endParentheses - 1 - beginParentheses)
                        If formula.Length > (endParentheses + 1) Then
                            textEndFormula = formula.Substring(endParentheses + 1)
                        End If
                        ' With a single pair, "-(" means this pair is negated, so every '+' and
                        ' '-' inside is swapped. For example, "=A-(B+C)" becomes "=A-B-C".
                        If formula.Contains("-(") Then
                            'inversion de signe pour la formule si le signe esr -
                            Dim tabText As Char()
                            tabText = textParentheses.ToCharArray()
                            For i As Integer = 0 To tabText.Length - 1
                                If tabText(i) = "+"c Then
                                    tabText(i) = "-"c
                                ElseIf tabText(i) = "-"c Then
                                    tabText(i) = "+"c
                                End If
                            Next i
                            textParentheses = New String(tabText)
                            If tabText(0).ToString() = "+" Or tabText(0).ToString() = "-" Then
                                ' If the inverted content starts with a sign, the '-' before '('
                                ' becomes '+', and the later SimplifiedSigns merges them. For
                                ' example, "=A-(-B+C)" becomes "=A++B-C" and then "=A+B-C".
                                textFormula = textFormula.Substring(0, beginParentheses - 1) & textFormula.Substring(beginParentheses - 1, 1).Replace("-", "+")
                            End If
                        End If
                        formula = textFormula & textParentheses & textEndFormula

                        formula = SimplifiedSigns(formula)

                    End If
                End If
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "simplifiedFormula")
            Return formula
        End Function

#End Region

#Region "Arguments of the Function"
        ''' <summary>
        ''' Splits on the given separator, or on the culture's list separator when none is passed,
        ''' then trims each piece. Text without a separator returns one element.
        ''' </summary>
        Public Function getArgsFunction(ByVal formula As String, Optional ByVal listSeparator As String = "") As String()
            Dim argsTab() As String

            If listSeparator = "" Then
                argsTab = formula.Split(My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator)
            Else
                argsTab = formula.Split(listSeparator)
            End If
            For i As Integer = 0 To argsTab.Length - 1
                argsTab(i) = argsTab(i).Trim()
            Next
            Return argsTab
        End Function
#End Region

#Region "catch error"
        ''' <summary>
        ''' Returns an empty string when startIndex or length falls outside the text, for example
        ''' ("abc", 1, 5). A Nothing text still throws, since only ArgumentOutOfRangeException is
        ''' caught.
        ''' </summary>
        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            Try
                Return text.Substring(startIndex, length)
            Catch outOfRange As ArgumentOutOfRangeException
                Return String.Empty
            End Try
        End Function
#End Region

    End Class
End Namespace
