' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): a cell's formula, computed simply
' each time its value is read, from the current cells: numbers, "text", TRUE/FALSE, references (A1, $A$1,
' 'Sheet'!A1, A1:B3, the workbook's names), + - * / ^ % & and the comparisons, parentheses, and the
' worksheet functions the exercises ask for (English names, or French ones with ";" between arguments).
' What it can't compute gives Excel's error value (#NAME?, #VALUE!, #DIV/0!, #REF!, #N/A, #NUM!).
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Computes a cell's formula again each time Range.Value or Range.Text reads it. Computed hands
    ''' the text to Parser, which evaluates while it reads: each precedence level calls the next
    ''' one, and each operator or function call is wrapped in Guard so that an ErrorException turns
    ''' into an error value on the spot. References come back as Range objects. Scalar turns them
    ''' into one value, and CellValues walks them cell by cell for functions that take ranges. Every
    ''' cell read goes back through Computed, and the thread's set of cells under computation makes
    ''' a cell met again inside itself count as 0. ValueOf gives an error as its Int32 code and
    ''' Shown gives it as its text; a formula the parser can't read gives #NAME?, and any other
    ''' exception gives #VALUE!.
    ''' </summary>
    Friend NotInheritable Class Formulas

        ''' <summary>An error value: Range.Value gives its code as an Int32, Range.Text its text, as Excel does.</summary>
        Private NotInheritable Class ErrorValue
            Public ReadOnly Text As String
            Public ReadOnly Code As Integer

            Private Sub New(ByVal text As String, ByVal number As Integer)
                Me.Text = text
                Code = &H800A0000 + number
            End Sub

            Public Shared ReadOnly Div0 As New ErrorValue("#DIV/0!", 2007)
            Public Shared ReadOnly Value As New ErrorValue("#VALUE!", 2015)
            Public Shared ReadOnly Ref As New ErrorValue("#REF!", 2023)
            Public Shared ReadOnly Name As New ErrorValue("#NAME?", 2029)
            Public Shared ReadOnly Num As New ErrorValue("#NUM!", 2036)
            Public Shared ReadOnly NA As New ErrorValue("#N/A", 2042)
            Public Shared ReadOnly All As ErrorValue() = {Div0, Value, Ref, Name, Num, NA}
        End Class

        ''' <summary>Carries an error value out of a computation, up to the operator or function that gives it.</summary>
        Private NotInheritable Class ErrorException
            Inherits Exception
            Public ReadOnly Value As ErrorValue

            Public Sub New(ByVal value As ErrorValue)
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' Excel's Range.Formula accepts only English names with commas and leaves French names and
        ''' ";" to FormulaLocal, whereas this stub reads a formula written either way.
        ''' </summary>
        Private Shared ReadOnly French As New Dictionary(Of String, String) From {
            {"SOMME", "SUM"}, {"MOYENNE", "AVERAGE"}, {"NB", "COUNT"}, {"NBVAL", "COUNTA"}, {"SI", "IF"}, {"ET", "AND"},
            {"OU", "OR"}, {"NON", "NOT"}, {"SIERREUR", "IFERROR"}, {"ARRONDI", "ROUND"}, {"GAUCHE", "LEFT"},
            {"DROITE", "RIGHT"}, {"STXT", "MID"}, {"MAJUSCULE", "UPPER"}, {"MINUSCULE", "LOWER"}, {"NBCAR", "LEN"},
            {"CONCATENER", "CONCATENATE"}, {"AUJOURDHUI", "TODAY"}, {"MAINTENANT", "NOW"}, {"RECHERCHEV", "VLOOKUP"},
            {"NB.SI", "COUNTIF"}, {"SOMME.SI", "SUMIF"}, {"SOUS.TOTAL", "SUBTOTAL"}, {"VPM", "PMT"}}

        ''' <summary>The cells whose formula is being computed: a cell met again inside its own computation counts as 0.</summary>
        <ThreadStatic> Private Shared pioComputing As HashSet(Of Cell)

        ''' <summary>What Range.Value reads: the cell's value, or its formula's result (an error as its Int32 code).</summary>
        Friend Shared Function ValueOf(ByVal sheet As _Worksheet, ByVal x As Cell) As Object
            Dim v As Object = Computed(sheet, x)
            Return If(TypeOf v Is ErrorValue, CObj(CType(v, ErrorValue).Code), v)
        End Function

        ''' <summary>The value Range.Text shows: an error as its text (#DIV/0!), a logical value as TRUE or FALSE.</summary>
        Friend Shared Function Shown(ByVal sheet As _Worksheet, ByVal x As Cell) As Object
            Dim v As Object = Computed(sheet, x)
            If TypeOf v Is ErrorValue Then Return CType(v, ErrorValue).Text
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            Return v
        End Function

        Private Shared Function Computed(ByVal sheet As _Worksheet, ByVal x As Cell) As Object
            If x Is Nothing Then Return Nothing
            If x.Formula Is Nothing Then Return x.Value
            If pioComputing Is Nothing Then pioComputing = New HashSet(Of Cell)
            If Not pioComputing.Add(x) Then Return 0.0
            Try
                Return If(Guard(Function() Scalar(New Parser(x.Formula, sheet).Run())), 0.0)
            Catch ex As FormatException
                Return ErrorValue.Name
            Catch ex As Exception
                Return ErrorValue.Value
            Finally
                pioComputing.Remove(x)
            End Try
        End Function

        Private Shared Function Guard(ByVal compute As Func(Of Object)) As Object
            Try
                Return compute()
            Catch ex As ErrorException
                Return ex.Value
            End Try
        End Function

#Region " Values "

        Private Shared Function ValueAt(ByVal sheet As _Worksheet, ByVal row As Integer, ByVal column As Integer) As Object
            Return Computed(sheet, sheet.GetCell(row, column, False))
        End Function

        ''' <summary>A single cell's value for a reference; a range of several cells can't be one value.</summary>
        Private Shared Function Scalar(ByVal v As Object) As Object
            Dim r As Range = TryCast(v, Range)
            If r Is Nothing Then Return v
            ' A range of several cells gives #VALUE! here, whereas Excel takes the cell that lies
            ' in the formula's own row or column (implicit intersection).
            If r.Count <> 1 Then Return ErrorValue.Value
            Return ValueAt(r.Worksheet, r.Row, r.Column)
        End Function

        Private Shared Function CellValues(ByVal r As Range, Optional ByVal skipSubtotals As Boolean = False) As IEnumerable(Of Object)
            Return r.CellsInUse().Select(Function(x) r.Worksheet.GetCell(x.Row, x.Column, False)).
                Where(Function(c) c IsNot Nothing AndAlso Not (skipSubtotals AndAlso c.Formula IsNot Nothing AndAlso Regex.IsMatch(c.Formula, "SUBTOTAL\(|SOUS\.TOTAL\(", RegexOptions.IgnoreCase))).
                Select(Function(c) Computed(r.Worksheet, c)).ToList()
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso Not TypeOf v Is Boolean AndAlso Not TypeOf v Is ErrorValue
        End Function

        Private Shared Function Failed(ByVal v As Object) As Object
            If TypeOf v Is ErrorValue Then Throw New ErrorException(CType(v, ErrorValue))
            Return v
        End Function

        Private Shared Function Num(ByVal v As Object) As Double
            v = Failed(Scalar(v))
            If v Is Nothing Then Return 0
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is DateTime Then Return CDate(v).ToOADate()
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.CurrentCulture, d) OrElse Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                Throw New ErrorException(ErrorValue.Value)
            End If
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Str(ByVal v As Object) As String
            v = Failed(Scalar(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is DateTime Then Return CDate(v).ToOADate().ToString(CultureInfo.CurrentCulture)
            Return Convert.ToString(v, CultureInfo.CurrentCulture)
        End Function

        Private Shared Function Bool(ByVal v As Object) As Boolean
            v = Failed(Scalar(v))
            If TypeOf v Is String Then
                If String.Equals(CStr(v), "TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(CStr(v), "FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
                Throw New ErrorException(ErrorValue.Value)
            End If
            Return Num(v) <> 0
        End Function

#End Region

#Region " Operators "

        Private Shared Function Arithmetic(ByVal op As Char, ByVal left As Object, ByVal right As Object) As Object
            Dim a As Object = Scalar(left), b As Object = Scalar(right)
            Dim p As Double = Num(a), q As Double = Num(b), result As Double
            Select Case op
                Case "+"c : result = p + q
                Case "-"c : result = p - q
                Case "*"c : result = p * q
                Case "/"c
                    If q = 0 Then Throw New ErrorException(ErrorValue.Div0)
                    result = p / q
                ' Excel gives #NUM! for 0^0 and #DIV/0! for 0 raised to a negative power. Here
                ' Math.Pow gives 1 for the first case, and for the second it gives an infinity,
                ' which the check below turns into #NUM!.
                Case Else : result = Math.Pow(p, q)
            End Select
            If Double.IsNaN(result) OrElse Double.IsInfinity(result) Then Throw New ErrorException(ErrorValue.Num)
            ' A date plus or minus days stays a date (Excel gives the formula's cell a date format).
            If (op = "+"c OrElse op = "-"c) AndAlso (TypeOf a Is DateTime Xor TypeOf b Is DateTime) Then Return DateTime.FromOADate(result)
            Return result
        End Function

        ''' <summary>Excel's order: numbers, then texts (case ignored), then logical values; an empty cell is 0, "" or FALSE.</summary>
        Private Shared Function Compare(ByVal left As Object, ByVal right As Object, ByVal op As String) As Boolean
            Dim a As Object = Failed(Scalar(left)), b As Object = Failed(Scalar(right))
            If a Is Nothing Then a = Blank(b)
            If b Is Nothing Then b = Blank(a)
            Dim ka As Integer = Kind(a), kb As Integer = Kind(b)
            Dim order As Integer = If(ka <> kb, ka.CompareTo(kb), If(ka = 0, Num(a).CompareTo(Num(b)), String.Compare(Str(a), Str(b), StringComparison.CurrentCultureIgnoreCase)))
            Select Case op
                Case "=" : Return order = 0
                Case "<>" : Return order <> 0
                Case "<" : Return order < 0
                Case ">" : Return order > 0
                Case "<=" : Return order <= 0
                Case Else : Return order >= 0
            End Select
        End Function

        Private Shared Function Blank(ByVal other As Object) As Object
            If TypeOf other Is String Then Return ""
            If TypeOf other Is Boolean Then Return False
            Return 0.0
        End Function

        Private Shared Function Kind(ByVal v As Object) As Integer
            Return If(TypeOf v Is String, 1, If(TypeOf v Is Boolean, 2, 0))
        End Function

#End Region

#Region " Functions "

        Private Shared Function Numbers(ByVal args As IEnumerable(Of Object), Optional ByVal skipSubtotals As Boolean = False) As List(Of Double)
            Dim found As New List(Of Double)
            For Each a As Object In args
                If TypeOf a Is Range Then
                    found.AddRange(CellValues(CType(a, Range), skipSubtotals).Select(AddressOf Failed).Where(AddressOf IsNumber).Select(AddressOf Num))
                ElseIf a IsNot Nothing Then
                    found.Add(Num(a))
                End If
            Next
            Return found
        End Function

        Private Shared Function CountA(ByVal args As IEnumerable(Of Object)) As Double
            Return args.Sum(Function(a) If(TypeOf a Is Range, CellValues(CType(a, Range)).Count(Function(v) v IsNot Nothing), If(a Is Nothing, 0, 1)))
        End Function

        ''' <summary>A criterion of COUNTIF/SUMIF ("liverpool", 130, ">100") met by a value.</summary>
        Private Shared Function Meets(ByVal v As Object, ByVal criterion As Object) As Boolean
            ' A blank cell never meets a criterion here, so COUNTIF(range,"") counts no empty
            ' cells, which Excel does count. A criterion's * and ? are plain characters here,
            ' where Excel reads them as wildcards.
            If v Is Nothing OrElse TypeOf v Is ErrorValue Then Return False
            Dim op As String = "="
            Dim m As Match = Regex.Match(Str(criterion), "^(<=|>=|<>|<|>|=)(.*)$")
            If m.Success Then
                op = m.Groups(1).Value
                Dim d As Double
                criterion = If(Double.TryParse(m.Groups(2).Value, NumberStyles.Float, CultureInfo.CurrentCulture, d), CObj(d), m.Groups(2).Value)
            End If
            If TypeOf criterion Is String AndAlso IsNumber(v) Then
                Dim d As Double
                If Double.TryParse(CStr(criterion), NumberStyles.Float, CultureInfo.CurrentCulture, d) Then criterion = d
            End If
            Return Compare(v, criterion, op)
        End Function

        Private Shared Function CallFunction(ByVal word As String, ByVal args As List(Of Object)) As Object
            Dim english As String = Nothing
            If Not French.TryGetValue(word, english) Then english = word
            Dim arg As Func(Of Integer, Object) = Function(i) If(i < args.Count, args(i), Nothing)
            Select Case english
                Case "SUM" : Return Numbers(args).Sum()
                Case "AVERAGE"
                    Dim found As List(Of Double) = Numbers(args)
                    If found.Count = 0 Then Throw New ErrorException(ErrorValue.Div0)
                    Return found.Average()
                Case "MIN" : Return Numbers(args).DefaultIfEmpty(0).Min()
                Case "MAX" : Return Numbers(args).DefaultIfEmpty(0).Max()
                Case "COUNT" : Return CDbl(args.Sum(Function(a) If(TypeOf a Is Range, CellValues(CType(a, Range)).Count(AddressOf IsNumber), If(IsNumber(a), 1, 0))))
                Case "COUNTA" : Return CountA(args)
                Case "SUBTOTAL"
                    Dim rest As List(Of Object) = args.Skip(1).ToList()
                    ' Only function numbers 1 to 5 and 9, with their 101 to 105 and 109 forms, are
                    ' computed here. Excel also computes 6, 7, 8, 10 and 11, which give #VALUE!
                    ' here. The 100+ forms are treated as their base forms, and no row is left
                    ' out, whereas Excel leaves out filtered rows for every number and leaves out
                    ' hand-hidden rows for the 100+ forms.
                    Select Case CInt(Num(arg(0))) Mod 100
                        Case 1 : Return CallFunction("AVERAGE", Numbers(rest, True).Cast(Of Object)().ToList())
                        Case 2 : Return CDbl(Numbers(rest, True).Count)
                        ' Unlike the other numbers here, COUNTA counts nested SUBTOTAL cells too,
                        ' whereas Excel skips them for every function number.
                        Case 3 : Return CountA(rest)
                        Case 4 : Return Numbers(rest, True).DefaultIfEmpty(0).Max()
                        Case 5 : Return Numbers(rest, True).DefaultIfEmpty(0).Min()
                        Case 9 : Return Numbers(rest, True).Sum()
                    End Select
                    Throw New ErrorException(ErrorValue.Value)
                Case "IF"
                    If Bool(arg(0)) Then Return If(args.Count > 1, If(arg(1), 0.0), True)
                    Return If(args.Count > 2, If(arg(2), 0.0), False)
                Case "IFERROR" : Return If(TypeOf Scalar(arg(0)) Is ErrorValue, arg(1), arg(0))
                Case "AND", "OR"
                    Dim logical As New List(Of Boolean)
                    For Each a As Object In args
                        If TypeOf a Is Range Then
                            logical.AddRange(CellValues(CType(a, Range)).Select(AddressOf Failed).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is String).Select(AddressOf Bool))
                        Else
                            logical.Add(Bool(a))
                        End If
                    Next
                    If logical.Count = 0 Then Throw New ErrorException(ErrorValue.Value)
                    Return If(english = "AND", logical.All(Function(b) b), logical.Any(Function(b) b))
                Case "NOT" : Return Not Bool(arg(0))
                Case "ABS" : Return Math.Abs(Num(arg(0)))
                Case "ROUND"
                    Dim digits As Integer = CInt(Math.Truncate(Num(arg(1))))
                    If digits >= 0 AndAlso digits <= 15 Then Return Math.Round(Num(arg(0)), digits, MidpointRounding.AwayFromZero)
                    Return Math.Round(Num(arg(0)) / 10 ^ -digits, MidpointRounding.AwayFromZero) * 10 ^ -digits
                Case "LEFT" : Dim s As String = Str(arg(0)) : Return s.Substring(0, Math.Min(s.Length, CInt(If(args.Count > 1, Num(arg(1)), 1))))
                Case "RIGHT"
                    Dim s As String = Str(arg(0)), n As Integer = Math.Min(s.Length, CInt(If(args.Count > 1, Num(arg(1)), 1)))
                    Return s.Substring(s.Length - n)
                Case "MID"
                    Dim s As String = Str(arg(0)), start As Integer = CInt(Num(arg(1))) - 1
                    If start >= s.Length Then Return ""
                    Return s.Substring(start, Math.Min(s.Length - start, CInt(Num(arg(2)))))
                Case "UPPER" : Return Str(arg(0)).ToUpper(CultureInfo.CurrentCulture)
                Case "LOWER" : Return Str(arg(0)).ToLower(CultureInfo.CurrentCulture)
                Case "LEN" : Return CDbl(Str(arg(0)).Length)
                Case "CONCATENATE" : Return String.Concat(args.Select(AddressOf Str))
                Case "TODAY" : Return DateTime.Today
                Case "NOW" : Return DateTime.Now
                Case "PMT"
                    Dim rate As Double = Num(arg(0)), periods As Double = Num(arg(1)), present As Double = Num(arg(2)), future As Double = Num(arg(3)), due As Double = Num(arg(4))
                    If rate = 0 Then Return -(present + future) / periods
                    Dim growth As Double = Math.Pow(1 + rate, periods)
                    Return -rate * (future + present * growth) / ((1 + rate * due) * (growth - 1))
                Case "VLOOKUP"
                    Dim table As Range = TryCast(arg(1), Range)
                    If table Is Nothing Then Throw New ErrorException(ErrorValue.NA)
                    Dim col As Integer = CInt(Math.Truncate(Num(arg(2))))
                    If col < 1 OrElse col > table.LastColumn - table.Column + 1 Then Throw New ErrorException(ErrorValue.Ref)
                    Dim wanted As Object = Failed(Scalar(arg(0)))
                    Dim exact As Boolean = args.Count > 3 AndAlso (arg(3) Is Nothing OrElse Not Bool(arg(3)))
                    Dim found As Integer = 0
                    For r As Integer = table.Row To table.LastRow
                        Dim key As Object = ValueAt(table.Worksheet, r, table.Column)
                        If key Is Nothing OrElse TypeOf key Is ErrorValue OrElse Kind(key) <> Kind(wanted) Then Continue For
                        If exact Then
                            If Compare(key, wanted, "=") Then found = r : Exit For
                        ElseIf Compare(key, wanted, "<=") Then
                            found = r
                        Else
                            Exit For
                        End If
                    Next
                    If found = 0 Then Throw New ErrorException(ErrorValue.NA)
                    Return ValueAt(table.Worksheet, found, table.Column + col - 1)
                Case "COUNTIF", "SUMIF"
                    Dim where As Range = TryCast(arg(0), Range)
                    If where Is Nothing Then Throw New ErrorException(ErrorValue.Value)
                    Dim total As Double = 0
                    Dim summed As Range = If(TryCast(arg(2), Range), where)
                    For Each x As Range In where.CellsInUse()
                        If Not Meets(ValueAt(where.Worksheet, x.Row, x.Column), arg(1)) Then Continue For
                        If english = "COUNTIF" Then
                            total += 1
                        Else
                            Dim v As Object = Failed(ValueAt(summed.Worksheet, summed.Row + x.Row - where.Row, summed.Column + x.Column - where.Column))
                            If IsNumber(v) Then total += Num(v)
                        End If
                    Next
                    Return total
            End Select
            Return ErrorValue.Name
        End Function

#End Region

        ''' <summary>Reads a formula and computes it as it goes (one pass, Excel's precedence).</summary>
        Private NotInheritable Class Parser
            Private ReadOnly pioText As String
            Private ReadOnly pioSheet As _Worksheet
            Private ReadOnly pioSeparator As String
            Private ReadOnly pioDecimal As String
            Private pioPosition As Integer

            Public Sub New(ByVal text As String, ByVal sheet As _Worksheet)
                pioText = text
                pioSheet = sheet
                ' A formula with ";" between arguments is written the French way, with "," in numbers.
                Dim semicolon As Boolean = Regex.Replace(text, """[^""]*""", "").Contains(";")
                pioSeparator = If(semicolon, ";", ",")
                pioDecimal = If(semicolon, ",", ".")
            End Sub

            Public Function Run() As Object
                pioPosition = 1
                Dim v As Object = Comparison()
                SkipSpaces()
                If pioPosition < pioText.Length Then Throw New FormatException()
                Return v
            End Function

            Private Sub SkipSpaces()
                Do While pioPosition < pioText.Length AndAlso Char.IsWhiteSpace(pioText(pioPosition))
                    pioPosition += 1
                Loop
            End Sub

            Private Function Accept(ByVal token As String) As Boolean
                SkipSpaces()
                If pioPosition + token.Length > pioText.Length OrElse String.Compare(pioText, pioPosition, token, 0, token.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
                pioPosition += token.Length
                Return True
            End Function

            Private Function Comparison() As Object
                Dim left As Object = Concatenation()
                Do
                    Dim op As String = {"<=", ">=", "<>", "=", "<", ">"}.FirstOrDefault(AddressOf Accept)
                    If op Is Nothing Then Return left
                    Dim a As Object = left, b As Object = Concatenation()
                    left = Guard(Function() Compare(a, b, op))
                Loop
            End Function

            Private Function Concatenation() As Object
                Dim left As Object = Additive()
                Do While Accept("&")
                    Dim a As Object = left, b As Object = Additive()
                    left = Guard(Function() Str(a) & Str(b))
                Loop
                Return left
            End Function

            Private Function Additive() As Object
                Dim left As Object = Multiplicative()
                Do
                    Dim op As String = {"+", "-"}.FirstOrDefault(AddressOf Accept)
                    If op Is Nothing Then Return left
                    Dim a As Object = left, b As Object = Multiplicative()
                    left = Guard(Function() Arithmetic(op(0), a, b))
                Loop
            End Function

            Private Function Multiplicative() As Object
                Dim left As Object = Power()
                Do
                    Dim op As String = {"*", "/"}.FirstOrDefault(AddressOf Accept)
                    If op Is Nothing Then Return left
                    Dim a As Object = left, b As Object = Power()
                    left = Guard(Function() Arithmetic(op(0), a, b))
                Loop
            End Function

            Private Function Power() As Object
                Dim left As Object = Percent()
                Do While Accept("^")
                    Dim a As Object = left, b As Object = Percent()
                    left = Guard(Function() Arithmetic("^"c, a, b))
                Loop
                Return left
            End Function

            Private Function Percent() As Object
                Dim v As Object = Unary()
                Do While Accept("%")
                    Dim a As Object = v
                    v = Guard(Function() Arithmetic("/"c, a, 100.0))
                Loop
                Return v
            End Function

            Private Function Unary() As Object
                If Accept("-") Then
                    Dim a As Object = Unary()
                    Return Guard(Function() -Num(a))
                End If
                If Accept("+") Then Return Unary()
                Return Primary()
            End Function

            Private Function Primary() As Object
                SkipSpaces()
                If pioPosition >= pioText.Length Then Throw New FormatException()
                Dim rest As String = pioText.Substring(pioPosition)
                If Accept("(") Then
                    Dim v As Object = Comparison()
                    If Not Accept(")") Then Throw New FormatException()
                    Return v
                End If
                Dim m As Match = Regex.Match(rest, "^""((?:[^""]|"""")*)""")
                If m.Success Then
                    pioPosition += m.Length
                    Return m.Groups(1).Value.Replace("""""", """")
                End If
                m = Regex.Match(rest, "^(?=\d|" & Regex.Escape(pioDecimal) & "\d)\d*(?:" & Regex.Escape(pioDecimal) & "\d*)?(?:[eE][+-]?\d+)?")
                If m.Success Then
                    pioPosition += m.Length
                    Return Double.Parse(m.Value.Replace(pioDecimal, "."), CultureInfo.InvariantCulture)
                End If
                Dim known As ErrorValue = ErrorValue.All.FirstOrDefault(Function(e) rest.StartsWith(e.Text, StringComparison.OrdinalIgnoreCase))
                If known IsNot Nothing Then
                    pioPosition += known.Text.Length
                    Return known
                End If
                ' A cell or a range, with or without its sheet.
                m = Regex.Match(rest, "^(?:('(?:[^']|'')+'|[A-Za-z_][\w.]*)!)?\$?([A-Za-z]{1,3})\$?(\d+)(?::\$?([A-Za-z]{1,3})\$?(\d+))?(?![\w(.!])")
                If m.Success Then
                    pioPosition += m.Length
                    Dim sheet As _Worksheet = pioSheet
                    If m.Groups(1).Success Then
                        Dim sheetName As String = m.Groups(1).Value
                        If sheetName.StartsWith("'") Then sheetName = sheetName.Substring(1, sheetName.Length - 2).Replace("''", "'")
                        sheet = pioSheet.Parent.Sheets.ToList().FirstOrDefault(Function(s) String.Equals(s.Name, sheetName, StringComparison.OrdinalIgnoreCase))
                        If sheet Is Nothing Then Return ErrorValue.Ref
                    End If
                    Dim c1 As Integer = _Worksheet.ColumnNumber(m.Groups(2).Value), r1 As Integer = CInt(m.Groups(3).Value)
                    Dim c2 As Integer = If(m.Groups(4).Success, _Worksheet.ColumnNumber(m.Groups(4).Value), c1)
                    Dim r2 As Integer = If(m.Groups(5).Success, CInt(m.Groups(5).Value), r1)
                    If Math.Max(c1, c2) > _Worksheet.MaxColumns OrElse Math.Max(r1, r2) > _Worksheet.MaxRows OrElse Math.Min(r1, r2) < 1 Then Return ErrorValue.Ref
                    Return New Range(CType(sheet, Worksheet), Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2))
                End If
                m = Regex.Match(rest, "^[A-Za-z_][\w.]*")
                If Not m.Success Then Throw New FormatException()
                pioPosition += m.Length
                Dim word As String = m.Value.ToUpperInvariant()
                If Accept("(") Then
                    Dim args As List(Of Object) = Arguments()
                    Return Guard(Function() CallFunction(word, args))
                End If
                If word = "TRUE" OrElse word = "VRAI" Then Return True
                If word = "FALSE" OrElse word = "FAUX" Then Return False
                For Each item As Name In pioSheet.Parent.Names
                    If String.Equals(item.Name, m.Value, StringComparison.OrdinalIgnoreCase) Then Return item.RefersToRange
                Next
                Return ErrorValue.Name
            End Function

            ''' <summary>The arguments after "(", up to ")"; an argument left empty is Nothing.</summary>
            Private Function Arguments() As List(Of Object)
                Dim args As New List(Of Object)
                If Accept(")") Then Return args
                Do
                    SkipSpaces()
                    If pioPosition < pioText.Length AndAlso (pioText(pioPosition) = pioSeparator(0) OrElse pioText(pioPosition) = ")"c) Then
                        args.Add(Nothing)
                    Else
                        args.Add(Comparison())
                    End If
                    If Accept(")") Then Return args
                    If Not Accept(pioSeparator) Then Throw New FormatException()
                Loop
            End Function
        End Class

    End Class

End Namespace
