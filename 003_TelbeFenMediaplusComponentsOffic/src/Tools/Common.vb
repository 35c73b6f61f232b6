Imports System.Threading
Imports System.Globalization
Imports System.Reflection


Namespace Tools

    ''' <summary>
    ''' Classe regroupant les méthodes utiles pour tout type de travaux sur Excel
    ''' </summary>
    Public Class Common
        Public Enum XLCVErr
            ErrDiv0 = -2146826281
            ErrNA = -2146826246
            ErrName = -2146826259
            ErrNull = -2146826288
            ErrNum = -2146826252
            ErrRef = -2146826265
            ErrValue = -2146826273
        End Enum

        ''' <summary>
        ''' Le range contient-il une erreur XLCVErr
        ''' </summary>
        Public Function IsXLCVErr(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean

            For Each r As Microsoft.Office.Interop.Excel.Range In range
                ' Excel interop returns error cells as Int32 codes, while numbers come back as
                ' Double, so any Int32 marks an error. The first error cell found returns True.
                If TypeOf r.Value2 Is Int32 Then
                    Return True
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' Le range contient-il l'erreur XLCVErr indiquée
        ''' </summary>
        Public Function IsXLCVErr(ByVal range As Microsoft.Office.Interop.Excel.Range, ByVal whichError As XLCVErr) As Boolean

            For Each celRange As Microsoft.Office.Interop.Excel.Range In range
                If TypeOf celRange.Value Is Integer AndAlso CType(celRange.Value, Integer) = whichError Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Le range contient-il un code vide
        ''' </summary>
        Public Function IsXLEmpty(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
            For Each r As Microsoft.Office.Interop.Excel.Range In range
                ' True as soon as one cell has no value. An empty range returns False.
                If r.Value Is Nothing Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' La cellule contient-elle une erreur ?
        ''' </summary>
        Public Function IsErrorValue(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isErrorValue")
            Try
                ' Only whether reading the value throws matters; the value itself is not used.
                Dim valeur As Object = range.Value
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue")
                Return True
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue")
            Return False
        End Function

        ''' <summary>
        ''' Le classeur possède-t-il une date de dernière impression ?
        ''' </summary>
        ''' <returns>True si la date de dernière impression est disponible.</returns>
        Public Function IsPrintViewActive(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isPrintViewActive")

            Try
                ' BuiltinDocumentProperties is a late-bound COM collection, so its item and its
                ' value are read through InvokeMember. A missing or unset date throws, and that
                ' gives False.
                Dim lastPrintDateProperty As Object = workbook.BuiltinDocumentProperties.GetType().InvokeMember("item", BindingFlags.GetProperty, Nothing, workbook.BuiltinDocumentProperties, New Object() {"Last Print Date"})
                Dim lastPrintDate As String = lastPrintDateProperty.GetType().InvokeMember("value", BindingFlags.GetProperty, Nothing, lastPrintDateProperty, New Object() {}).ToString
            Catch
                TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive")
                Return False
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive")
            Return True
        End Function

        ''' <summary>
        ''' On converti un nombre en caractére en un caractére utilisable en fonction de la culture du module
        ''' </summary>
        Public Function ConvertDecimalWithCurrentCulture(ByVal decimalString As String) As String
            Dim nfi As NumberFormatInfo = My.Component.ApplicationManager.CurrentCulture.NumberFormat
            ' Every "." is replaced, e.g. "3.5" becomes "3,5" under a culture whose decimal
            ' separator is ",".
            Return decimalString.Replace(".", nfi.NumberDecimalSeparator)
        End Function

        ''' <summary>
        ''' Same as the module-culture version, but uses the current thread's culture instead.
        ''' </summary>
        Public Function ConvertDecimalWithThreadCulture(decimalString As String) As String
            Dim nfi As NumberFormatInfo = Thread.CurrentThread.CurrentCulture.NumberFormat
            Return decimalString.Replace(".", nfi.NumberDecimalSeparator)
        End Function
        ''' <summary>
        ''' Cette méthode permet de retourner le séparateur de liste de la culture courante lorsque cette dernière est différente de celle du tableau excel.
        ''' </summary>
        Public Function GetListSeparator() As String
            Dim numDecSep As String = String.Empty
            Dim listSep As String = String.Empty
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetListSeparator")
            numDecSep = My.Component.ApplicationManager.CurrentCulture.NumberFormat.NumberDecimalSeparator
            listSep = My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator
            ' Only when both separators are "," is ";" used, so that argument separators are not
            ' mistaken for decimal commas.
            If numDecSep = listSep AndAlso numDecSep = "," Then
                'Le séparateur décimal et le séparateur de liste sont identiques : on utilise le point-virgule
                listSep = ";"
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "GetListSeparator")
            Return listSep
        End Function

        ''' <summary>
        ''' Permet de remplacer les séparateurs de liste de la formule par celui de la culture courante
        ''' </summary>
        ''' <param name="formula">La formule du message</param>
        ''' <returns>Une chaine de caractère</returns>
        Public Function ConvertListSeparator(ByVal formula As String) As String
            Dim listSep As String = GetListSeparator()

            ' Both ";" and "," become the list separator, so every comma in the formula is
            ' replaced, not just argument separators.
            Return formula.Replace(";", listSep).Replace(",", listSep)

        End Function

        ''' <summary>
        ''' Permet de combiner une base URL et d’un ou plusieurs chemins relatifs, le retour étant une URL absolue.
        ''' </summary>
        ''' <param name="baseUrl">L’URL de base.</param>
        ''' <param name="paths">Les chemins relatifs à combiner.</param>
        ''' <returns>Une URL absolue.</returns>
        Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths() As String) As String
            Dim _sep As Char = "/"c
            Dim _url As String = baseUrl.TrimEnd("/"c).TrimEnd("\"c)
            ' The untrimmed base must be an absolute URI, or the Uri constructor throws. Its
            ' scheme decides the separator: "\" for file URIs and "/" for all others.
            Dim _baseUri As New Uri(baseUrl)

            If _baseUri.Scheme = Uri.UriSchemeFile Then
                _sep = "\"c
            End If

            For Each _path As String In paths
                _url = String.Format("{0}{2}{1}", _url, _path.TrimStart(_sep), _sep)
            Next

            Return _url
        End Function


        ''' <summary>
        ''' Cette méthode permet de récupérer d’une chaîne de caratère le contenu de la culture courante du module.
        ''' </summary>
        ''' <param name="resx">La chaîne de caratère contenant toutes les cultures de la localisation.</param>
        ''' <returns>La chaine de caractère correspondant aux réglages de la culture courante.</returns>
        Public Function GetFormulaByLanguage(ByVal resx As String) As String
            ' The entries are separated by ";", so an entry cannot contain one. A FormulaCulture
            ' index outside the array throws IndexOutOfRangeException.
            Dim _sArray() As String = resx.Split(CChar(";"))
            Dim _result As String = _sArray(My.Component.ApplicationManager.FormulaCulture)

            ' Commas in the chosen entry are taken as list separators and replaced with the module
            ' culture's separator.
            Return _result.Replace(",", My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator)
        End Function

        ''' <summary>
        ''' Dire si l'application (ou le fichier passé en paramètre) a une fenêtre cachée
        ''' </summary>
        ''' <returns>Renvoie true ou false.</returns>
        ''' <param name="workbookName">Si aucun paramètre n'est fourni, l'application est testé. Si un nom de fichier est en paramètre c'est le fichier qui est testé.</param>
        Public Function IsHiddenWindow(Optional ByVal workbookName As String = "") As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "IsHiddenWindow")
            Try
                For Each cl As Object In My.Component.ApplicationManager.Application.Workbooks
                    ' An empty name checks every window of every open workbook. Otherwise only
                    ' workbooks with exactly that name are checked.
                    If workbookName = "" Then
                        For Each w As Microsoft.Office.Interop.Excel.Window In CType(cl, Microsoft.Office.Interop.Excel.Workbook).Windows
                            If Not w.Visible Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "IsHiddenWindow")
                                Return True
                            End If
                        Next
                    Else
                        If CType(cl, Microsoft.Office.Interop.Excel.Workbook).Name = workbookName Then
                            For Each w As Microsoft.Office.Interop.Excel.Window In CType(cl, Microsoft.Office.Interop.Excel.Workbook).Windows
                                If Not w.Visible Then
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

        ''' <summary>
        ''' Permet de simplifier les signes dans les formules Excel
        ''' </summary>
        ''' <param name="formula">La formule</param>
        ''' <returns>Une chaine de caractère</returns>
        Public Function SimplifiedSigns(ByVal formula As String) As String
            TraceHelp.DebutTrace(Me.GetType.ToString, "simplifiedSigns")
            Try
                ' Each pass can create a new pair, so it loops until none is left, e.g. "1---2"
                ' becomes "1+-2" and then "1-2". Every replacement shortens the string, so the
                ' loop ends.
                While (formula.Contains("=+") Or formula.Contains("++") Or formula.Contains("+-") Or formula.Contains("-+") Or formula.Contains("--"))
                    formula = formula.Replace("=+", "=").Replace("++", "+").Replace("+-", "-").Replace("-+", "-").Replace("--", "+")
                End While

            Catch ex As Exception
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "simplifiedSigns")
            Return formula
        End Function

        ''' <summary>
        ''' Permet de simplifier les formules Excel
        ''' </summary>
        ''' <param name="formula">La formule</param>
        ''' <returns>Une chaine de caractère</returns>
        Public Function SimplifiedFormula(ByVal formula As String) As String
            Dim start As Integer = 0
            Dim [stop] As Integer = 0
            Dim begining As String = ""
            Dim ending As String = ""
            Dim subPartition As String = ""
            Dim arrayOfSub() As Char


            TraceHelp.DebutTrace(Me.GetType.ToString, "simplifiedFormula")
            Try
                formula = SimplifiedSigns(formula)
                If formula.Contains("(") And formula.Contains(")") Then
                    start = formula.IndexOf("(")
                    [stop] = formula.IndexOf(")")
                    ' Only a formula with exactly one pair of parentheses is rewritten, and not
                    ' when *, / or ^ (or % after it) touches the pair, whose removal would change
                    ' the value; a function's own parentheses go (=SUM(B5:B10) gives =SUMB5:B10,
                    ' the shape the callers compare with). If ")" comes before "(", Substring
                    ' throws and the formula is returned with only its signs simplified.
                    If (formula.LastIndexOf("(") = start And formula.LastIndexOf(")") = [stop]) AndAlso (start = 0 OrElse "*/^".IndexOf(formula.Chars(start - 1)) < 0) AndAlso ([stop] + 1 >= formula.Length OrElse "*/^%".IndexOf(formula.Chars([stop] + 1)) < 0) Then
                        begining = formula.Substring(0, start)
                        subPartition = formula.Substring(start + 1, ([stop] - 1) - start)
                        If formula.Length > [stop] + 1 Then
                            ending = formula.Substring([stop] + 1)
                        End If
                        ' Inside a "-(...)" group every sign flips, e.g. "=A-(B+C)" becomes
                        ' "=A-B-C".
                        If formula.Contains("-(") Then
                            arrayOfSub = subPartition.ToCharArray
                            For i As Integer = 0 To arrayOfSub.Length - 1
                                If arrayOfSub(i) = "+"c Then
                                    arrayOfSub(i) = "-"c
                                ElseIf arrayOfSub(i) = "-"c Then
                                    arrayOfSub(i) = "+"c
                                End If
                            Next
                            subPartition = New String(arrayOfSub)
                            ' A sign right after the opening parenthesis, as in "=A-(-B+C)" giving
                            ' "+B-C", would double up with the "-" before it, so that "-" becomes
                            ' "+": "=A+" plus "+B-C" gives "=A++B-C", which the next pass turns
                            ' into "=A+B-C".
                            If arrayOfSub(0).ToString = "+" Or arrayOfSub(0).ToString = "-" Then begining = begining.Substring(0, start - 1) + begining.Substring(start - 1, 1).Replace("-", "+")
                        End If
                        formula = begining + subPartition + ending
                        formula = SimplifiedSigns(formula)
                    End If
                End If
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, "simplifiedFormula")
            Return formula
        End Function

        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            Dim res As String

            Try
                ' Only out-of-range arguments give an empty string; a Nothing text still throws.
                res = text.Substring(startIndex, length)

            Catch ex As ArgumentOutOfRangeException
                res = String.Empty
            End Try
            Return res
        End Function


    End Class

End Namespace
