' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): worksheets, their cells and
' ranges. A cell holds a value, a formula (computed when its value is read: Formula.vb), a number format
' and a note; a range is a rectangle of cells of one sheet.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>One cell's state.</summary>
    Friend Class Cell
        Public Value As Object
        Public Formula As String
        Public NumberFormat As String = "General"
        Public Note As String
        Public Locked As Boolean = True
        Public Merged As Boolean
        Public StyleName As String = "Normal"
        ''' <summary>The formats set on the cell (Font.Bold, Interior.Color, HorizontalAlignment, ...).</summary>
        Public ReadOnly Formats As New Dictionary(Of String, Object)
    End Class

    ''' <summary>The worksheet's members (the interop's _Worksheet interface).</summary>
    Public Class _Worksheet
        Friend ReadOnly pioBook As Workbook
        Friend ReadOnly CellsByKey As New Dictionary(Of Long, Cell)
        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384

        Friend Sub New(ByVal book As Workbook, ByVal sheetName As String)
            pioBook = book
            Name = sheetName
        End Sub

        Public Property Name As String
        Public Property Visible As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Public Property ProtectContents As Boolean
        Public Property StandardWidth As Double = 8.43
        ''' <summary>The widths set on columns; the others have the standard one.</summary>
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)

        ''' <summary>What is set on whole rows ("R5.Hidden") and columns ("C2.Hidden").</summary>
        Friend ReadOnly LineFormats As New Dictionary(Of String, Object)

        Friend Function LineFormat(ByVal key As String, ByVal name As String, ByVal byDefault As Object) As Object
            Dim v As Object = Nothing
            Return If(LineFormats.TryGetValue(key & name, v), v, byDefault)
        End Function

        Friend Function ColumnWidth(ByVal c As Integer) As Object
            Dim width As Double
            Return If(ColumnWidths.TryGetValue(c, width), width, StandardWidth)
        End Function
        Public ReadOnly Property Shapes As New Shapes()
        Public ReadOnly Property Comments As New Comments(Me)
        Public ReadOnly Property Tab As New Tab()
        Public ReadOnly Property PageSetup As New PageSetup()
        Public ReadOnly Property Outline As New Outline(Me)
        Public ReadOnly Property ListObjects As New ListObjects()
        Private ReadOnly pioChartObjects As New ChartObjects()
        Private ReadOnly pioPivotTables As New PivotTables()
        Private pioScenarios As Scenarios

        ''' <summary>The sheet's scenarios, or one of them.</summary>
        Public Function Scenarios(Optional ByVal Index As Object = Nothing) As Object
            If pioScenarios Is Nothing Then pioScenarios = New Scenarios(CType(Me, Worksheet))
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return pioScenarios
            Return pioScenarios(Index)
        End Function

        ''' <summary>The sheet's embedded charts, or one of them.</summary>
        Public Function ChartObjects(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return pioChartObjects
            Return pioChartObjects(Index)
        End Function

        ''' <summary>The sheet's pivot tables, or one of them.</summary>
        Public Function PivotTables(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return pioPivotTables
            Return pioPivotTables(Index)
        End Function
        Public ReadOnly Property QueryTables As New QueryTables()
        Private ReadOnly pioCustomProperties As New CustomProperties()

        Public Function CustomProperties() As CustomProperties
            Return pioCustomProperties
        End Function
        Public ReadOnly Property Hyperlinks As New Hyperlinks()
        Friend ReadOnly SparklineGroups As New SparklineGroups()

        Public ReadOnly Property Parent As Workbook
            Get
                Return pioBook
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return pioBook.Application
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return pioBook.Sheets.IndexOf(CType(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(CType(Me, Worksheet), 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>A range from an address ("A1", "B2:C4", a name of the workbook) or two corners.</summary>
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Dim first As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Parse(CStr(Cell1)))
            If Cell2 Is Nothing OrElse TypeOf Cell2 Is System.Reflection.Missing Then Return first
            Dim last As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Parse(CStr(Cell2)))
            Return New Range(CType(Me, Worksheet), Math.Min(first.Row, last.Row), Math.Min(first.Column, last.Column), Math.Max(first.LastRow, last.LastRow), Math.Max(first.LastColumn, last.LastColumn))
        End Function

        Private Function Parse(ByVal address As String) As Range
            Dim text As String = address.Replace("$", "").Trim()
            If text.Contains("!") Then text = text.Substring(text.LastIndexOf("!"c) + 1)
            ' A lone column ("B") or a lone row ("5") is accepted here as the whole column or row,
            ' whereas Excel raises an error unless it is given "B:B" or "5:5".
            Dim m As Match = Regex.Match(text, "^([A-Za-z]{1,3})?(\d+)?(?::([A-Za-z]{1,3})?(\d+)?)?$")
            If text.Length = 0 OrElse Not m.Success Then
                For Each item As Name In pioBook.Names
                    If String.Equals(item.Name, address, StringComparison.OrdinalIgnoreCase) Then Return item.RefersToRange
                Next
                Throw New COMException("Exception from HRESULT: 0x800A03EC (range '" & address & "')")
            End If
            Dim c1 As Integer = If(m.Groups(1).Success, ColumnNumber(m.Groups(1).Value), 1)
            Dim r1 As Integer = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 1)
            Dim hasSecond As Boolean = m.Groups(3).Success OrElse m.Groups(4).Success
            Dim c2 As Integer = If(m.Groups(3).Success, ColumnNumber(m.Groups(3).Value), If(hasSecond, If(m.Groups(1).Success, c1, MaxColumns), If(m.Groups(1).Success, c1, MaxColumns)))
            Dim r2 As Integer = If(m.Groups(4).Success, CInt(m.Groups(4).Value), If(hasSecond, If(m.Groups(2).Success, r1, MaxRows), If(m.Groups(2).Success, r1, MaxRows)))
            Return New Range(CType(Me, Worksheet), r1, c1, r2, c2)
        End Function

        Friend Shared Function ColumnNumber(ByVal letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n
        End Function

        Friend Shared Function ColumnLetters(ByVal column As Integer) As String
            Dim text As String = ""
            Do While column > 0
                Dim r As Integer = (column - 1) Mod 26
                text = ChrW(AscW("A"c) + r) & text
                column = (column - 1) \ 26
            Loop
            Return text
        End Function

        Friend Function GetCell(ByVal row As Integer, ByVal column As Integer, ByVal create As Boolean) As Cell
            Dim key As Long = CLng(row) * MaxColumns + column
            Dim found As Cell = Nothing
            If Not CellsByKey.TryGetValue(key, found) AndAlso create Then
                found = New Cell()
                CellsByKey(key) = found
            End If
            Return found
        End Function

        Public Sub Activate()
            pioBook.Activate()
            pioBook.Sheets.Active = CType(Me, Worksheet)
        End Sub

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            ' Replace is ignored in this stub, so the sheet is simply activated, whereas in Excel
            ' passing False adds the sheet to the current selection of sheets.
            Activate()
        End Sub

        Public Sub Delete()
            pioBook.Sheets.Delete(CType(Me, Worksheet))
        End Sub

        Friend Function ToXml() As XElement
            Dim element As New XElement("Worksheet", New XAttribute("Name", Name), New XAttribute("Visible", CInt(Visible)))
            For Each item As ChartObject In pioChartObjects
                element.Add(New XElement("ChartObject", New XAttribute("Name", item.Name), item.Chart.ToXml()))
            Next
            element.Add(Shapes.ToXml())
            For Each pair As KeyValuePair(Of Long, Cell) In CellsByKey
                Dim c As Cell = pair.Value
                Dim x As New XElement("Cell", New XAttribute("Key", pair.Key), New XAttribute("NumberFormat", c.NumberFormat))
                If c.Value IsNot Nothing Then
                    x.Add(New XAttribute("Type", c.Value.GetType().FullName), New XAttribute("Value", Convert.ToString(c.Value, Globalization.CultureInfo.InvariantCulture)))
                End If
                If c.Formula IsNot Nothing Then x.Add(New XAttribute("Formula", c.Formula))
                If c.Note IsNot Nothing Then x.Add(New XAttribute("Note", c.Note))
                element.Add(x)
            Next
            For Each item As Scenario In CType(Scenarios(), Scenarios)
                element.Add(New XElement("Scenario", New XAttribute("Name", item.Name), New XAttribute("Comment", If(item.Comment, "")), New XAttribute("ChangingCells", item.ChangingCells.Address()),
                                         item.pioValues.Select(Function(v) New XElement("Value", New XAttribute("Type", v.GetType().FullName), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))
            Next
            Return element
        End Function

        Friend Sub FromXml(ByVal element As XElement)
            Visible = CType(CInt(element.Attribute("Visible").Value), XlSheetVisibility)
            For Each x As XElement In element.Elements("ChartObject")
                Dim item As ChartObject = pioChartObjects.Add(0, 0, 480, 288)
                item.Name = x.Attribute("Name").Value
                item.Chart.FromXml(x.Element("Chart"))
            Next
            For Each x As XElement In element.Elements("Shape")
                Shapes.FromXml(x)
            Next
            For Each x As XElement In element.Elements("Cell")
                Dim c As New Cell With {.NumberFormat = x.Attribute("NumberFormat").Value, .Formula = x.Attribute("Formula")?.Value, .Note = x.Attribute("Note")?.Value}
                If x.Attribute("Value") IsNot Nothing Then
                    c.Value = Convert.ChangeType(x.Attribute("Value").Value, Type.GetType(x.Attribute("Type").Value), Globalization.CultureInfo.InvariantCulture)
                End If
                CellsByKey(CLng(x.Attribute("Key").Value)) = c
            Next
            For Each x As XElement In element.Elements("Scenario")
                CType(Scenarios(), Scenarios).Add(x.Attribute("Name").Value, x.Attribute("ChangingCells").Value,
                                                  x.Elements("Value").Select(Function(v) Convert.ChangeType(v.Value, Type.GetType(v.Attribute("Type").Value), Globalization.CultureInfo.InvariantCulture)).ToArray(), x.Attribute("Comment").Value)
            Next
        End Sub
    End Class

    ''' <summary>A sheet's outline: where its summary rows stand (below the detail, as Excel starts) and which row levels show.</summary>
    Public Class Outline
        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Public Property SummaryRow As XlSummaryRow = XlSummaryRow.xlSummaryBelow

        ''' <summary>Hides the rows grouped deeper than RowLevels and shows the others.</summary>
        Public Function ShowLevels(Optional ByVal RowLevels As Object = Nothing, Optional ByVal ColumnLevels As Object = Nothing) As Object
            ' ColumnLevels is ignored in this stub, so columns are never hidden or shown, whereas
            ' Excel also applies the column outline levels.
            If RowLevels Is Nothing Then Return True
            For Each key As String In pioSheet.LineFormats.Keys.Where(Function(k) k.StartsWith("R") AndAlso k.EndsWith("OutlineLevel")).ToList()
                pioSheet.LineFormats(key.Replace("OutlineLevel", "Hidden")) = CInt(pioSheet.LineFormats(key)) > CInt(RowLevels)
            Next
            Return True
        End Function
    End Class

    Public Class Worksheet
        Inherits _Worksheet

        Friend Sub New(ByVal book As Workbook, ByVal sheetName As String)
            MyBase.New(book, sheetName)
        End Sub
    End Class

    Public Class Tab
        Public Property Color As Object = False
        Public Property ColorIndex As Object = XlColorIndex.xlColorIndexNone
    End Class

    Public Class PageSetup
        Public Property Orientation As XlPageOrientation = XlPageOrientation.xlPortrait
        Public Property PrintArea As String = ""
        Public Property PrintTitleRows As String = ""
        Public Property CenterHeader As String = ""
        Public Property CenterFooter As String = ""
        Public Property LeftHeader As String = ""
        Public Property RightFooter As String = ""
        Public Property Zoom As Object = 100
    End Class

    Public Class Comment
        Private ReadOnly pioCell As Range

        Friend Sub New(ByVal cell As Range)
            pioCell = cell
        End Sub

        Public Property Visible As Boolean

        Public ReadOnly Property Parent As Range
            Get
                Return pioCell
            End Get
        End Property

        Public Function Text(Optional ByVal Text_ As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String
            ' Start and Overwrite are ignored in this stub, so any new text replaces the whole
            ' note, whereas Excel can insert the text at Start without replacing what is already
            ' there.
            If Text_ IsNot Nothing AndAlso Not TypeOf Text_ Is System.Reflection.Missing Then pioCell.NoteText(Text_)
            Return pioCell.NoteText()
        End Function

        Public Sub Delete()
            pioCell.ClearComments()
        End Sub
    End Class

    Public Class Comments
        Implements IEnumerable

        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Private Function All() As List(Of Comment)
            Return pioSheet.CellsByKey.Where(Function(c) c.Value.Note IsNot Nothing).OrderBy(Function(c) c.Key).Select(Function(c) New Comment(New Range(CType(pioSheet, Worksheet), CInt(c.Key \ _Worksheet.MaxColumns), CInt(c.Key Mod _Worksheet.MaxColumns), CInt(c.Key \ _Worksheet.MaxColumns), CInt(c.Key Mod _Worksheet.MaxColumns)))).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Comment
            Get
                Return All()(index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class Hyperlink
        Public Property Address As String
    End Class

    Public Class Hyperlinks
        Inherits Collection(Of Hyperlink)

        Public Function Add(ByVal Anchor As Object, ByVal Address As String, Optional ByVal SubAddress As Object = Nothing, Optional ByVal ScreenTip As Object = Nothing, Optional ByVal TextToDisplay As Object = Nothing) As Hyperlink
            ' Only the address is kept in this stub, with Anchor, SubAddress, ScreenTip and
            ' TextToDisplay ignored, whereas Excel attaches the link to the anchor and shows the
            ' given text and tip.
            Dim item As New Hyperlink With {.Address = Address}
            Items.Add(item)
            Return item
        End Function

        Public Sub Delete()
            Items.Clear()
        End Sub
    End Class

End Namespace
