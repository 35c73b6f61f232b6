' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): a range, a rectangle of cells
' of one worksheet (Worksheet.vb holds the cells).
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Range
        Implements IEnumerable

        Private ReadOnly pioSheet As Worksheet
        ''' <summary>The first row and column (1-based).</summary>
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row1 As Integer, ByVal column1 As Integer, ByVal row2 As Integer, ByVal column2 As Integer)
            pioSheet = sheet
            Row = row1
            Column = column1
            LastRow = row2
            LastColumn = column2
        End Sub

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return pioSheet
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return pioSheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return pioSheet.Application
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                ' The count is capped at Integer.MaxValue in this stub, unlike Excel, where Count
                ' overflows with an error on a range that large and CountLarge gives the true
                ' number.
                Return CInt(Math.Min(Integer.MaxValue, CLng(LastRow - Row + 1) * (LastColumn - Column + 1)))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New RowsOrColumns(Me, True)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New RowsOrColumns(Me, False)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A cell relative to the range's top left cell (1-based), or the n-th cell.</summary>
        Default Public Overridable ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Get
                If ColumnIndex Is Nothing OrElse TypeOf ColumnIndex Is System.Reflection.Missing Then
                    If TypeOf RowIndex Is String Then Return pioSheet.Range(RowIndex)
                    Dim n As Integer = CInt(RowIndex) - 1
                    Dim width As Integer = LastColumn - Column + 1
                    Return CellAt(Row + n \ width, Column + n Mod width)
                End If
                Dim c As Integer = If(TypeOf ColumnIndex Is String, _Worksheet.ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex))
                Return CellAt(Row + CInt(RowIndex) - 1, Column + c - 1)
            End Get
        End Property

        Private Function CellAt(ByVal r As Integer, ByVal c As Integer) As Range
            Return New Range(pioSheet, r, c, r, c)
        End Function

        Public Function Offset(Optional ByVal RowOffset As Object = Nothing, Optional ByVal ColumnOffset As Object = Nothing) As Range
            Dim dr As Integer = If(RowOffset Is Nothing, 0, CInt(RowOffset))
            Dim dc As Integer = If(ColumnOffset Is Nothing, 0, CInt(ColumnOffset))
            ' No bounds check is made in this stub, unlike Excel, which raises an error when the
            ' shifted range would fall outside the sheet.
            Return New Range(pioSheet, Row + dr, Column + dc, LastRow + dr, LastColumn + dc)
        End Function

        Public Function Resize(Optional ByVal RowSize As Object = Nothing, Optional ByVal ColumnSize As Object = Nothing) As Range
            Dim rows As Integer = If(RowSize Is Nothing, LastRow - Row + 1, CInt(RowSize))
            Dim cols As Integer = If(ColumnSize Is Nothing, LastColumn - Column + 1, CInt(ColumnSize))
            Return New Range(pioSheet, Row, Column, Row + rows - 1, Column + cols - 1)
        End Function

        ''' <summary>The last filled cell from this one in that direction (Ctrl+arrow).</summary>
        Public Function [End](ByVal Direction As XlDirection) As Range
            Dim r As Integer = Row, c As Integer = Column
            Dim dr As Integer = If(Direction = XlDirection.xlDown, 1, If(Direction = XlDirection.xlUp, -1, 0))
            Dim dc As Integer = If(Direction = XlDirection.xlToRight, 1, If(Direction = XlDirection.xlToLeft, -1, 0))
            Dim filled As Func(Of Integer, Integer, Boolean) = Function(rr, cc) Formulas.ValueOf(pioSheet, pioSheet.GetCell(rr, cc, False)) IsNot Nothing
            If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                Do While r + dr >= 1 AndAlso c + dc >= 1 AndAlso filled(r + dr, c + dc)
                    r += dr : c += dc
                Loop
            Else
                Do
                    r += dr : c += dc
                Loop Until r <= 1 OrElse c <= 1 OrElse r >= _Worksheet.MaxRows OrElse c >= _Worksheet.MaxColumns OrElse filled(r, c)
                r = Math.Max(1, r) : c = Math.Max(1, c)
            End If
            Return CellAt(r, c)
        End Function

        Private Iterator Function AllCells() As IEnumerable(Of Range)
            For r As Integer = Row To LastRow
                For c As Integer = Column To LastColumn
                    Yield CellAt(r, c)
                Next
            Next
        End Function

        ''' <summary>The cells of the range that exist (a whole sheet only goes over its used cells).</summary>
        Friend Function CellsInUse() As IEnumerable(Of Range)
            If Count <= 100000 Then Return AllCells()
            Return pioSheet.CellsByKey.Keys.Select(Function(k) CellAt(CInt(k \ _Worksheet.MaxColumns), CInt(k Mod _Worksheet.MaxColumns))).Where(Function(x) x.Row >= Row AndAlso x.Row <= LastRow AndAlso x.Column >= Column AndAlso x.Column <= LastColumn).OrderBy(Function(x) x.Row).ThenBy(Function(x) x.Column).ToList()
        End Function

        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return CellsInUse().GetEnumerator()
        End Function

        Private Function First(ByVal create As Boolean) As Cell
            Return pioSheet.GetCell(Row, Column, create)
        End Function

        Private Sub ForEachCell(ByVal action As Action(Of Cell))
            For Each x As Range In AllCells()
                action(pioSheet.GetCell(x.Row, x.Column, True))
            Next
            pioSheet.Parent.Saved = False
        End Sub

#Region " Contents "

        ''' <summary>A cell's value, or a 2-D array (1-based) for several cells.</summary>
        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing, Optional ByVal unused As Object = Nothing) As Object
            Get
                If Row = LastRow AndAlso Column = LastColumn Then Return Formulas.ValueOf(pioSheet, First(False))
                Dim values(,) As Object = CType(Array.CreateInstance(GetType(Object), New Integer() {LastRow - Row + 1, LastColumn - Column + 1}, New Integer() {1, 1}), Object(,))
                For r As Integer = Row To LastRow
                    For c As Integer = Column To LastColumn
                        values(r - Row + 1, c - Column + 1) = Formulas.ValueOf(pioSheet, pioSheet.GetCell(r, c, False))
                    Next
                Next
                Return values
            End Get
            Set(ByVal v As Object)
                If TypeOf v Is Array AndAlso CType(v, Array).Rank = 2 Then
                    Dim a As Array = CType(v, Array)
                    For r As Integer = Row To LastRow
                        For c As Integer = Column To LastColumn
                            ' A source array smaller than the range throws here, unlike Excel,
                            ' which fills the cells beyond the array with #N/A.
                            SetValue(pioSheet.GetCell(r, c, True), a.GetValue(a.GetLowerBound(0) + r - Row, a.GetLowerBound(1) + c - Column))
                        Next
                    Next
                    pioSheet.Parent.Saved = False
                Else
                    ForEachCell(Sub(x) SetValue(x, v))
                End If
            End Set
        End Property

        Public Property Value2 As Object
            Get
                ' Value2 gives the same result as Value in this stub, unlike Excel, where Value2
                ' returns dates and currency as plain Double values.
                Return Value
            End Get
            Set(ByVal v As Object)
                Value = v
            End Set
        End Property

        ''' <summary>A value typed in: a text starting with "=" is a formula (its value is computed when read).</summary>
        Private Shared Sub SetValue(ByVal x As Cell, ByVal v As Object)
            If TypeOf v Is String AndAlso CStr(v).StartsWith("=") Then
                x.Formula = CStr(v)
                x.Value = Nothing
            Else
                x.Formula = Nothing
                x.Value = If(TypeOf v Is String AndAlso CStr(v) = "", Nothing, v)
            End If
        End Sub

        ''' <summary>The formula as written, else the value as text.</summary>
        Public Property Formula As Object
            Get
                Dim x As Cell = First(False)
                If x Is Nothing Then Return ""
                ' Only the first cell is read in this stub, unlike Excel, which returns a 2-D
                ' array of formulas for a range of several cells.
                Return If(x.Formula, If(x.Value Is Nothing, "", Convert.ToString(x.Value, Globalization.CultureInfo.InvariantCulture)))
            End Get
            Set(ByVal v As Object)
                ForEachCell(Sub(x) SetValue(x, v))
            End Set
        End Property

        Public Property FormulaLocal As Object
            Get
                ' FormulaLocal is the same as Formula in this stub, unlike Excel, which writes
                ' function names and separators in the user's language.
                Return Formula
            End Get
            Set(ByVal v As Object)
                Formula = v
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                ' Mixed ranges give False in this stub, unlike Excel, which answers Null when only
                ' some cells hold formulas.
                Return AllCells().All(Function(x) pioSheet.GetCell(x.Row, x.Column, False)?.Formula IsNot Nothing)
            End Get
        End Property

        ''' <summary>The value as shown (formatted with the cell's number format).</summary>
        Public ReadOnly Property Text As Object
            Get
                Dim x As Cell = First(False)
                Dim v As Object = Formulas.Shown(pioSheet, x)
                If v Is Nothing Then Return ""
                If TypeOf v Is IFormattable AndAlso x.NumberFormat <> "General" AndAlso Not TypeOf v Is String Then
                    Try
                        ' The format is parsed as a .NET format string with its quotes removed,
                        ' not by Excel's number format rules, so the text can differ from what
                        ' Excel shows.
                        Return CType(v, IFormattable).ToString(x.NumberFormat.Replace("""", ""), Globalization.CultureInfo.CurrentCulture)
                    Catch ex As FormatException
                    End Try
                End If
                Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public Property NumberFormat As Object
            Get
                ' Only the first cell is read in this stub, unlike Excel, which answers Null when
                ' the cells' formats differ; Locked and MergeCells below read the first cell in
                ' the same way.
                Return If(First(False)?.NumberFormat, "General")
            End Get
            Set(ByVal v As Object)
                ForEachCell(Sub(x) x.NumberFormat = CStr(v))
            End Set
        End Property

        Public Property NumberFormatLocal As Object
            Get
                Return NumberFormat
            End Get
            Set(ByVal v As Object)
                NumberFormat = v
            End Set
        End Property

        Public Property Locked As Object
            Get
                Return If(First(False)?.Locked, True)
            End Get
            Set(ByVal v As Object)
                ForEachCell(Sub(x) x.Locked = CBool(v))
            End Set
        End Property

        Public Property MergeCells As Object
            Get
                Return If(First(False)?.Merged, False)
            End Get
            Set(ByVal v As Object)
                ' Each cell is only flagged in this stub, unlike Excel, which joins the range into
                ' one cell and keeps only the top left value.
                ForEachCell(Sub(x) x.Merged = CBool(v))
            End Set
        End Property

        Public Function Clear() As Object
            ForEachCell(Sub(x)
                            x.Value = Nothing
                            x.Formula = Nothing
                            x.NumberFormat = "General"
                            x.Formats.Clear()
                        End Sub)
            Return True
        End Function

        ''' <summary>Reads the cell's note, or writes it (Excel's Range.NoteText).</summary>
        Public Function NoteText(Optional ByVal Text As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As String
            ' Start and Length are ignored in this stub, unlike Excel, which uses them to read or
            ' replace part of the note.
            If Text IsNot Nothing AndAlso Not TypeOf Text Is System.Reflection.Missing Then
                First(True).Note = CStr(Text)
                pioSheet.Parent.Saved = False
            End If
            Return If(First(False)?.Note, "")
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                If First(False)?.Note Is Nothing Then Return Nothing
                Return New Comment(CellAt(Row, Column))
            End Get
        End Property

        Public Sub ClearComments()
            ForEachCell(Sub(x) x.Note = Nothing)
        End Sub

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return pioSheet.Hyperlinks
            End Get
        End Property

#End Region

#Region " Place "

        ''' <summary>The A1 address, absolute by default ($A$1, $A$1:$B$2).</summary>
        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing, Optional ByVal ReferenceStyle As Object = Nothing, Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                ' ReferenceStyle, External and RelativeTo are ignored in this stub, so the result
                ' is always A1 style with no sheet or workbook part, unlike Excel.
                Dim ra As String = If(RowAbsolute Is Nothing OrElse TypeOf RowAbsolute Is System.Reflection.Missing OrElse CBool(RowAbsolute), "$", "")
                Dim ca As String = If(ColumnAbsolute Is Nothing OrElse TypeOf ColumnAbsolute Is System.Reflection.Missing OrElse CBool(ColumnAbsolute), "$", "")
                Dim one As Func(Of Integer, Integer, String) = Function(r, c) ca & _Worksheet.ColumnLetters(c) & ra & r
                If Row = LastRow AndAlso Column = LastColumn Then Return one(Row, Column)
                Return one(Row, Column) & ":" & one(LastRow, LastColumn)
            End Get
        End Property

        Friend Function Reference() As String
            Return "='" & pioSheet.Name & "'!" & Address()
        End Function

        ''' <summary>The width of the range's columns (the sheet keeps each column's), Null when they differ.</summary>
        Public Property ColumnWidth As Object
            Get
                Return Same(Enumerable.Range(Column, LastColumn - Column + 1).Select(Function(c) pioSheet.ColumnWidth(c)))
            End Get
            Set(ByVal v As Object)
                For c As Integer = Column To LastColumn
                    pioSheet.ColumnWidths(c) = CDbl(v)
                Next
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetFormat("HorizontalAlignment", XlHAlign.xlHAlignGeneral)
            End Get
            Set(ByVal v As Object)
                SetFormat("HorizontalAlignment", v)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return GetFormat("VerticalAlignment", XlVAlign.xlVAlignBottom)
            End Get
            Set(ByVal v As Object)
                SetFormat("VerticalAlignment", v)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return GetFormat("WrapText", False)
            End Get
            Set(ByVal v As Object)
                SetFormat("WrapText", v)
            End Set
        End Property

        Public Property Orientation As Object
            Get
                Return GetFormat("Orientation", XlOrientation.xlHorizontal)
            End Get
            Set(ByVal v As Object)
                SetFormat("Orientation", v)
            End Set
        End Property

        ''' <summary>A format of the range's cells (each cell keeps its own): the value they share, Null when they differ.</summary>
        Friend Function GetFormat(ByVal name As String, ByVal byDefault As Object) As Object
            Dim used As IEnumerable(Of Cell) = CellsInUse().Select(Function(x) pioSheet.GetCell(x.Row, x.Column, False))
            If Count > 100000 AndAlso used.Count() < Count Then used = used.Concat({Nothing})
            Return Same(used.Select(Function(x)
                                        Dim v As Object = Nothing
                                        If x Is Nothing OrElse Not x.Formats.TryGetValue(name, v) Then v = byDefault
                                        Return v
                                    End Function))
        End Function

        Friend Sub SetFormat(ByVal name As String, ByVal v As Object)
            ForEachCell(Sub(x) x.Formats(name) = v)
        End Sub

        ''' <summary>The value all answers share (numbers compared as numbers), else Null, as Excel answers.</summary>
        Private Shared Function Same(ByVal values As IEnumerable(Of Object)) As Object
            Dim first As Object = values.FirstOrDefault()
            For Each v As Object In values.Skip(1)
                Dim equal As Boolean = If(IsNumeric(v) AndAlso IsNumeric(first) AndAlso Not TypeOf v Is Boolean, CDbl(v) = CDbl(first), Object.Equals(v, first))
                If Not equal Then Return DBNull.Value
            Next
            Return first
        End Function
        ''' <summary>The cell's style (set by name or as a Style).</summary>
        Public Property Style As Object
            Get
                Return New Style With {.Name = If(First(False)?.StyleName, "Normal")}
            End Get
            Set(ByVal v As Object)
                Dim styleName As String = If(TypeOf v Is Style, CType(v, Style).Name, CStr(v))
                ForEachCell(Sub(x) x.StyleName = styleName)
            End Set
        End Property
        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public Property FormulaHidden As Object
            Get
                Return GetFormat("FormulaHidden", False)
            End Get
            Set(ByVal v As Object)
                SetFormat("FormulaHidden", v)
            End Set
        End Property

        Public Property HasArray As Object
            Get
                Return GetFormat("HasArray", False)
            End Get
            Set(ByVal v As Object)
                SetFormat("HasArray", v)
            End Set
        End Property

        ''' <summary>Whether the range's rows are hidden (its columns' for whole columns), Null when they differ.</summary>
        Public Property Hidden As Object
            Get
                Return Same(Lines().Select(Function(key) pioSheet.LineFormat(key, "Hidden", False)))
            End Get
            Set(ByVal v As Object)
                ' Any range sets its rows here, unlike Excel, which requires Hidden to be set on
                ' whole rows or whole columns.
                For Each key As String In Lines()
                    pioSheet.LineFormats(key & "Hidden") = CBool(v)
                Next
            End Set
        End Property

        Public Property OutlineLevel As Object
            Get
                Return Same(Lines().Select(Function(key) pioSheet.LineFormat(key, "OutlineLevel", 1)))
            End Get
            Set(ByVal v As Object)
                For Each key As String In Lines()
                    pioSheet.LineFormats(key & "OutlineLevel") = CInt(v)
                Next
            End Set
        End Property

        Public Property PageBreak As Object
            Get
                Return Same(Lines().Select(Function(key) pioSheet.LineFormat(key, "PageBreak", XlPageBreak.xlPageBreakNone)))
            End Get
            Set(ByVal v As Object)
                For Each key As String In Lines()
                    pioSheet.LineFormats(key & "PageBreak") = v
                Next
            End Set
        End Property

        ''' <summary>The keys of the range's rows ("R5.") or, for whole columns, of its columns ("C2.").</summary>
        Private Function Lines() As IEnumerable(Of String)
            If Row = 1 AndAlso LastRow = _Worksheet.MaxRows AndAlso Not (Column = 1 AndAlso LastColumn = _Worksheet.MaxColumns) Then
                Return Enumerable.Range(Column, LastColumn - Column + 1).Select(Function(c) "C" & c & ".")
            End If
            Return Enumerable.Range(Row, LastRow - Row + 1).Select(Function(r) "R" & r & ".")
        End Function

        ''' <summary>The merged area around the first cell: the block of merged cells that holds it, else the cell.</summary>
        Public ReadOnly Property MergeArea As Range
            Get
                Dim merged As Func(Of Integer, Integer, Boolean) = Function(r, c) r >= 1 AndAlso c >= 1 AndAlso If(pioSheet.GetCell(r, c, False)?.Merged, False)
                If Not merged(Row, Column) Then Return CellAt(Row, Column)
                Dim r1 As Integer = Row, r2 As Integer = Row, c1 As Integer = Column, c2 As Integer = Column
                ' Cells carry only a merged flag here, so two separately merged blocks that touch
                ' come back as one area, unlike Excel, which keeps each merge area apart.
                While merged(r1 - 1, Column) : r1 -= 1 : End While
                While merged(r2 + 1, Column) : r2 += 1 : End While
                While merged(Row, c1 - 1) : c1 -= 1 : End While
                While merged(Row, c2 + 1) : c2 += 1 : End While
                Return New Range(pioSheet, r1, c1, r2, c2)
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property

        Friend Function Conditions() As List(Of FormatCondition)
            Dim kept As Object = Nothing
            If First(False) Is Nothing OrElse Not First(False).Formats.TryGetValue("FormatConditions", kept) Then Return New List(Of FormatCondition)
            Return CType(kept, List(Of FormatCondition))
        End Function

        Friend Sub AddCondition(ByVal item As FormatCondition)
            ForEachCell(Sub(x)
                            If Not x.Formats.ContainsKey("FormatConditions") Then x.Formats("FormatConditions") = New List(Of FormatCondition)
                            CType(x.Formats("FormatConditions"), List(Of FormatCondition)).Add(item)
                        End Sub)
        End Sub

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property SparklineGroups As SparklineGroups
            Get
                Return pioSheet.SparklineGroups
            End Get
        End Property

        Public Function [Select]() As Object
            ' The sheet is activated first in this stub, unlike Excel, where Select fails on a
            ' sheet that is not active.
            pioSheet.Activate()
            Dim window As Window = pioSheet.Parent.Windows(1)
            window.pioSelection = Me
            window.pioActiveCell = CellAt(Row, Column)
            Return True
        End Function

        Public Function Activate() As Object
            ' This always selects the range in this stub, unlike Excel, where Activate on a cell
            ' inside the current selection only moves the active cell.
            Return [Select]()
        End Function

        ''' <summary>The first cell of the range whose value (or formula) holds the text.</summary>
        Public Function Find(ByVal What As Object, Optional ByVal After As Object = Nothing, Optional ByVal LookIn As Object = Nothing, Optional ByVal LookAt As Object = Nothing, Optional ByVal SearchOrder As Object = Nothing, Optional ByVal SearchDirection As Object = Nothing, Optional ByVal MatchCase As Object = Nothing, Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing) As Range
            ' After, LookIn, LookAt, MatchCase and the search order are ignored in this stub: it
            ' takes the first case-insensitive partial match in row order, unlike Excel, which
            ' starts after the After cell (the top left cell by default) and wraps.
            Dim wanted As String = Convert.ToString(What).ToLowerInvariant()
            For Each x As Range In CellsInUse()
                Dim c As Cell = pioSheet.GetCell(x.Row, x.Column, False)
                If c Is Nothing Then Continue For
                Dim text As String = If(c.Formula, Convert.ToString(c.Value, Globalization.CultureInfo.CurrentCulture))
                If text IsNot Nothing AndAlso text.ToLowerInvariant().Contains(wanted) Then Return x
            Next
            Return Nothing
        End Function

        Public Function Copy(Optional ByVal Destination As Object = Nothing) As Object
            If TypeOf Destination Is Range Then
                Dim target As Range = CType(Destination, Range)
                For Each x As Range In AllCells()
                    Dim source As Cell = pioSheet.GetCell(x.Row, x.Column, False)
                    ' Formulas are copied verbatim and notes, styles, lock and merge flags are
                    ' not, unlike Excel, which shifts relative references; with no Destination
                    ' nothing happens, where Excel copies to the clipboard.
                    Dim t As Cell = target.pioSheet.GetCell(target.Row + x.Row - Row, target.Column + x.Column - Column, True)
                    If source IsNot Nothing Then
                        t.Value = source.Value : t.Formula = source.Formula : t.NumberFormat = source.NumberFormat
                        For Each format As KeyValuePair(Of String, Object) In source.Formats
                            t.Formats(format.Key) = format.Value
                        Next
                    End If
                Next
            End If
            Return True
        End Function

#End Region

        ''' <summary>The range's rows or columns, each one a range.</summary>
        Private Class RowsOrColumns
            Inherits Range

            Private ReadOnly pioRows As Boolean
            Private ReadOnly pioOwner As Range

            Public Sub New(ByVal owner As Range, ByVal rows As Boolean)
                MyBase.New(owner.pioSheet, owner.Row, owner.Column, owner.LastRow, owner.LastColumn)
                pioOwner = owner
                pioRows = rows
            End Sub

            ''' <summary>
            ''' Shadows means that code reaching this object through Rows or Columns, which are
            ''' typed as Range, gets the base cell count, unlike Excel, where Rows.Count is the
            ''' number of rows.
            ''' </summary>
            Public Shadows ReadOnly Property Count As Integer
                Get
                    Return If(pioRows, LastRow - Row + 1, LastColumn - Column + 1)
                End Get
            End Property

            Default Public Overrides ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
                Get
                    If TypeOf RowIndex Is String Then Return pioOwner.pioSheet.Range(RowIndex)
                    Dim n As Integer = CInt(RowIndex) - 1
                    If pioRows Then Return New Range(pioOwner.pioSheet, Row + n, Column, Row + n, LastColumn)
                    Return New Range(pioOwner.pioSheet, Row, Column + n, LastRow, Column + n)
                End Get
            End Property

            Public Overrides Function GetEnumerator() As IEnumerator
                ' Enumeration stops after 100000 rows or columns in this stub, unlike Excel, which
                ' visits them all.
                Return Enumerable.Range(1, Math.Min(Count, 100000)).Select(Function(i) Item(i)).GetEnumerator()
            End Function
        End Class
    End Class

    ''' <summary>Formats under one prefix (Font., Interior.) of a range's cells, or of an object of its own (a chart's font).</summary>
    Public MustInherit Class CellFormats
        Private ReadOnly pioRange As Range
        Private ReadOnly pioPrefix As String
        Private ReadOnly pioOwn As New Dictionary(Of String, Object)

        Protected Sub New(ByVal range As Range, ByVal prefix As String)
            pioRange = range
            pioPrefix = prefix
        End Sub

        Protected Function GetValue(ByVal name As String, ByVal byDefault As Object) As Object
            If pioRange IsNot Nothing Then Return pioRange.GetFormat(pioPrefix & name, byDefault)
            Dim v As Object = Nothing
            Return If(pioOwn.TryGetValue(name, v), v, byDefault)
        End Function

        Protected Sub SetValue(ByVal name As String, ByVal v As Object)
            If pioRange IsNot Nothing Then
                pioRange.SetFormat(pioPrefix & name, v)
            Else
                pioOwn(name) = v
            End If
        End Sub
    End Class

    Public Class Font
        Inherits CellFormats

        Public Sub New()
            MyBase.New(Nothing, "Font.")
        End Sub

        Friend Sub New(ByVal range As Range)
            MyBase.New(range, "Font.")
        End Sub

        Public Property Bold As Object
            Get
                Return GetValue("Bold", False)
            End Get
            Set(ByVal v As Object)
                SetValue("Bold", v)
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return GetValue("Italic", False)
            End Get
            Set(ByVal v As Object)
                SetValue("Italic", v)
            End Set
        End Property

        ''' <summary>"Regular", "Bold", "Italic" or "Bold Italic", from Bold and Italic.</summary>
        Public Property FontStyle As Object
            Get
                If TypeOf Bold Is DBNull OrElse TypeOf Italic Is DBNull Then Return DBNull.Value
                If CBool(Bold) Then Return If(CBool(Italic), "Bold Italic", "Bold")
                Return If(CBool(Italic), "Italic", "Regular")
            End Get
            Set(ByVal v As Object)
                Bold = CStr(v).Contains("Bold")
                Italic = CStr(v).Contains("Italic")
            End Set
        End Property

        Public Property Underline As Object
            Get
                Return GetValue("Underline", XlUnderlineStyle.xlUnderlineStyleNone)
            End Get
            Set(ByVal v As Object)
                SetValue("Underline", v)
            End Set
        End Property

        Public Property Strikethrough As Object
            Get
                Return GetValue("Strikethrough", False)
            End Get
            Set(ByVal v As Object)
                SetValue("Strikethrough", v)
            End Set
        End Property

        Public Property Superscript As Object
            Get
                Return GetValue("Superscript", False)
            End Get
            Set(ByVal v As Object)
                SetValue("Superscript", v)
            End Set
        End Property

        Public Property Subscript As Object
            Get
                Return GetValue("Subscript", False)
            End Get
            Set(ByVal v As Object)
                SetValue("Subscript", v)
            End Set
        End Property

        Public Property Name As Object
            Get
                ' The default font is fixed in this stub, unlike Excel, where it comes from the
                ' workbook's Normal style.
                Return GetValue("Name", "Calibri")
            End Get
            Set(ByVal v As Object)
                SetValue("Name", v)
            End Set
        End Property

        Public Property Size As Object
            Get
                Return GetValue("Size", 11.0)
            End Get
            Set(ByVal v As Object)
                SetValue("Size", v)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return GetValue("Color", 0)
            End Get
            Set(ByVal v As Object)
                SetValue("Color", v)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetValue("ColorIndex", -4105)
            End Get
            Set(ByVal v As Object)
                SetValue("ColorIndex", v)
            End Set
        End Property
    End Class

    Public Class Interior
        Inherits CellFormats

        Public Sub New()
            MyBase.New(Nothing, "Interior.")
        End Sub

        Friend Sub New(ByVal range As Range)
            MyBase.New(range, "Interior.")
        End Sub

        Public Property Color As Object
            Get
                Return GetValue("Color", 16777215)
            End Get
            Set(ByVal v As Object)
                SetValue("Color", v)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetValue("ColorIndex", XlColorIndex.xlColorIndexNone)
            End Get
            Set(ByVal v As Object)
                SetValue("ColorIndex", v)
            End Set
        End Property

        Public Property Pattern As Object
            Get
                Return GetValue("Pattern", XlPattern.xlPatternNone)
            End Get
            Set(ByVal v As Object)
                SetValue("Pattern", v)
            End Set
        End Property

        Public Property PatternColorIndex As Object
            Get
                Return GetValue("PatternColorIndex", XlColorIndex.xlColorIndexNone)
            End Get
            Set(ByVal v As Object)
                SetValue("PatternColorIndex", v)
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                Return GetValue("ThemeColor", Nothing)
            End Get
            Set(ByVal v As Object)
                SetValue("ThemeColor", v)
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return GetValue("TintAndShade", 0)
            End Get
            Set(ByVal v As Object)
                SetValue("TintAndShade", v)
            End Set
        End Property
    End Class

End Namespace
