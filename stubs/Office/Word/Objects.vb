' Stand-in for Word's object model (Microsoft.Office.Interop.Word): a document's bookmarks,
' styles, tables, shapes, sections and their headers and footers, held in memory.
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Word

    Public Class Bookmarks
        Implements IEnumerable
        Private ReadOnly pioDocument As Document
        Private ReadOnly pioWithin As Range

        Friend Sub New(ByVal document As Document, Optional ByVal within As Range = Nothing)
            pioDocument = document
            pioWithin = within
        End Sub

        Private ReadOnly Property List As List(Of Bookmark)
            Get
                If pioWithin Is Nothing Then Return pioDocument.BookmarkList.OrderBy(Function(b) b.Name).ToList()
                Return pioDocument.BookmarkList.Where(Function(b) b.pioStart >= pioWithin.Start AndAlso b.pioEnd <= pioWithin.End).OrderBy(Function(b) b.pioStart).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Exists(ByVal Name As String) As Boolean
            Return List.Any(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As Bookmark
            Get
                If TypeOf Index Is String Then
                    Dim found As Bookmark = List.FirstOrDefault(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The requested member of the collection does not exist.", &H800A1735)
                    Return found
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' The name is not checked here, unlike Word, which rejects a bookmark name that is not
        ''' valid, such as one containing a space.
        ''' </summary>
        Public Function Add(ByVal Name As String, Optional ByRef Range As Object = Nothing) As Bookmark
            pioDocument.BookmarkList.RemoveAll(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
            Dim r As Range = If(TryCast(Range, Range), pioDocument.ActiveWindow.Selection.Range)
            Dim bookmark As New Bookmark(pioDocument, Name, r.Start, r.End)
            pioDocument.BookmarkList.Add(bookmark)
            pioDocument.Saved = False
            Return bookmark
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Bookmark
        Private ReadOnly pioDocument As Document
        Friend pioStart As Integer
        Friend pioEnd As Integer

        Friend Sub New(ByVal document As Document, ByVal name As String, ByVal start As Integer, ByVal [end] As Integer)
            pioDocument = document
            Me.Name = name
            pioStart = start
            pioEnd = [end]
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Range As Range
            Get
                Return New Range(pioDocument, pioStart, pioEnd)
            End Get
        End Property

        ''' <summary>
        ''' Start and End are read-only in this stub, unlike Word, where both can be set to move the
        ''' bookmark.
        ''' </summary>
        Public ReadOnly Property Start As Integer
            Get
                Return pioStart
            End Get
        End Property

        Public ReadOnly Property [End] As Integer
            Get
                Return pioEnd
            End Get
        End Property

        Public ReadOnly Property Empty As Boolean
            Get
                Return pioStart = pioEnd
            End Get
        End Property

        Public Sub Delete()
            pioDocument.BookmarkList.Remove(Me)
        End Sub

        Public Sub [Select]()
            Range.Select()
        End Sub
    End Class

    ''' <summary>A document's styles: Word's built-in ones and those added.</summary>
    Public Class Styles
        Implements IEnumerable
        Private ReadOnly pioDocument As Document
        Friend ReadOnly Added As New List(Of Style)
        ''' <summary>
        ''' Only these names count as built-in here, while Word's Styles collection holds many more
        ''' built-in styles, so looking up one missing from this list throws.
        ''' </summary>
        Private Shared ReadOnly BuiltIn As String() = {"Normal", "Title", "Subtitle", "Heading 1", "Heading 2", "Heading 3", "Heading 4", "Quote", "Intense Quote", "List Paragraph", "No Spacing", "Strong", "Emphasis", "Hyperlink", "TOC 1", "TOC 2", "Caption", "Default Paragraph Font", "Title Char"}

        Friend Sub New(ByVal document As Document)
            pioDocument = document
        End Sub

        Private ReadOnly Property List As List(Of Style)
            Get
                Dim all As New List(Of Style)(Added)
                For Each name As String In BuiltIn
                    If Not all.Any(Function(s) String.Equals(s.NameLocal, name, StringComparison.OrdinalIgnoreCase)) Then all.Add(New Style(pioDocument, name, True))
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Style
            Get
                If TypeOf Index Is String Then
                    Dim found As Style = List.FirstOrDefault(Function(s) String.Equals(s.NameLocal, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The requested member of the collection does not exist.", &H800A1735)
                    Return found
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Type is ignored and a name already in use is not rejected, unlike Word, which raises an
        ''' error for a duplicate style name. An added style named like a built-in one hides that
        ''' built-in style in List.
        ''' </summary>
        Public Function Add(ByVal Name As String, Optional ByRef Type As Object = Nothing) As Style
            Dim style As New Style(pioDocument, Name)
            Added.Add(style)
            pioDocument.Saved = False
            Return style
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Style
        Inherits StandInObject
        Private ReadOnly pioDocument As Document

        Friend Sub New(ByVal document As Document, ByVal name As String, Optional ByVal builtIn As Boolean = False)
            pioDocument = document
            If name <> "" Then SetValue("NameLocal", name)
            SetValue("BuiltIn", builtIn)
            SetValue("OutlineLevel", LevelOf(name))
            Font = New Font(New List(Of PropertyBag) From {Values})
        End Sub

        ''' <summary>The outline level of a style's paragraphs: "Heading 1" to "Heading 9" are at levels 1 to 9, the others body text.</summary>
        Friend Shared Function LevelOf(ByVal name As String) As WdOutlineLevel
            Dim heading As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(name, "^Heading ([1-9])$")
            Return If(heading.Success, CType(CInt(heading.Groups(1).Value), WdOutlineLevel), WdOutlineLevel.wdOutlineLevelBodyText)
        End Function

        Public Property NameLocal As String
            Get
                Return GetValue("NameLocal", "")
            End Get
            Set(value As String)
                SetValue("NameLocal", value)
            End Set
        End Property

        Public ReadOnly Property BuiltIn As Boolean
            Get
                Return GetValue("BuiltIn", False)
            End Get
        End Property

        ''' <summary>Whether a paragraph of the document has this style.</summary>
        Public ReadOnly Property InUse As Boolean
            Get
                ' Here an added style counts as in use only once a paragraph has it, unlike Word,
                ' where any style created in the document is in use.
                Return BuiltIn OrElse pioDocument.ParagraphList.Any(Function(p) String.Equals(p.StyleName, NameLocal, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property Font As Font

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(New List(Of PropertyBag) From {Values})
            End Get
        End Property

        Public Property BaseStyle As Object
            Get
                Return GetValue("BaseStyle", "")
            End Get
            Set(value As Object)
                SetValue("BaseStyle", If(TypeOf value Is Style, DirectCast(value, Style).NameLocal, CStr(value)))
            End Set
        End Property

        Public Property QuickStyle As Boolean
            Get
                Return GetValue("QuickStyle", False)
            End Get
            Set(value As Boolean)
                SetValue("QuickStyle", value)
            End Set
        End Property

        Public Sub Delete()
            pioDocument.Styles.Added.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return NameLocal
        End Function
    End Class

    Public Class Tables
        Implements IEnumerable
        Private ReadOnly pioDocument As Document

        Friend Sub New(ByVal document As Document)
            pioDocument = document
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioDocument.TableList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Table
            Get
                Return pioDocument.TableList(Index - 1)
            End Get
        End Property

        ''' <summary>
        ''' Range, DefaultTableBehavior and AutoFitBehavior are ignored. The table is appended to
        ''' the list rather than placed at Range as in Word, so the order of Tables follows the
        ''' order of adding, not position in the document.
        ''' </summary>
        Public Function Add(ByVal Range As Range, ByVal NumRows As Integer, ByVal NumColumns As Integer, Optional ByRef DefaultTableBehavior As Object = Nothing, Optional ByRef AutoFitBehavior As Object = Nothing) As Table
            Dim table As New Table(pioDocument, NumRows, NumColumns)
            pioDocument.TableList.Add(table)
            pioDocument.Saved = False
            Return table
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioDocument.TableList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A table: its cells' texts, row by row.</summary>
    Public Class Table
        Inherits StandInObject
        Private ReadOnly pioDocument As Document
        Friend ReadOnly CellList As New List(Of Cell)
        Private ReadOnly pioColumns As Integer

        Friend Sub New(ByVal document As Document, ByVal rows As Integer, ByVal columns As Integer)
            pioDocument = document
            pioColumns = columns
            For r As Integer = 1 To rows
                For c As Integer = 1 To columns
                    CellList.Add(New Cell(document, r, c))
                Next
            Next
        End Sub

        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Return CellList((Row - 1) * pioColumns + Column - 1)
        End Function

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me, CellList.Count \ Math.Max(pioColumns, 1))
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me, pioColumns)
            End Get
        End Property

        Public ReadOnly Property Range As TableRange
            Get
                Return New TableRange(pioDocument, Me)
            End Get
        End Property

        Public Property Style As Object
            Get
                Return GetValue("Style", "Table Grid")
            End Get
            Set(value As Object)
                SetValue("Style", If(TypeOf value Is Style, DirectCast(value, Style).NameLocal, CStr(value)))
            End Set
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Values)
            End Get
        End Property

        Public Sub Delete()
            pioDocument.TableList.Remove(Me)
        End Sub
    End Class

    ''' <summary>A table's range: its cells, rows and columns.</summary>
    Public Class TableRange
        Inherits Range
        Private ReadOnly pioTable As Table
        Friend Sub New(ByVal document As Document, ByVal table As Table)
            MyBase.New(document, 0, 0)
            pioTable = table
        End Sub
        Public Overrides ReadOnly Property Cells As Cells
            Get
                Return New Cells(pioTable.CellList)
            End Get
        End Property
        Public Overrides ReadOnly Property Rows As Rows
            Get
                Return pioTable.Rows
            End Get
        End Property
        Public Overrides ReadOnly Property Columns As Columns
            Get
                Return pioTable.Columns
            End Get
        End Property
        Public Overrides Property Text As String
            Get
                ' Unlike Word, no end-of-row mark follows each row's last cell, so the text holds
                ' only the cells' texts, each ended by its end-of-cell mark.
                Return String.Concat(pioTable.CellList.Select(Function(c) c.pioText & vbCr & ChrW(7)))
            End Get
            Set(value As String)
            End Set
        End Property
    End Class

    Public Class Rows
        Implements IEnumerable
        Private ReadOnly pioTable As Table
        Private ReadOnly pioCount As Integer
        Friend Sub New(ByVal table As Table, ByVal count As Integer)
            pioTable = table
            pioCount = count
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pioCount
            End Get
        End Property
        ''' <summary>
        ''' The index is not checked here. Word raises an error for a row that does not exist, while
        ''' this stub returns a Row with no cells.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Row
            Get
                Return New Row(pioTable, Index)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, pioCount).Select(Function(i) New Row(pioTable, i)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A table's row; its format is kept in the values of its first cell.</summary>
    Public Class Row
        Private ReadOnly pioTable As Table
        Friend Sub New(ByVal table As Table, ByVal index As Integer)
            pioTable = table
            Me.Index = index
        End Sub
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(pioTable.CellList.Where(Function(c) c.RowIndex = Index).ToList())
            End Get
        End Property
        Private ReadOnly Property Values As PropertyBag
            Get
                Return Cells(1).Values
            End Get
        End Property
        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Values)
            End Get
        End Property
        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(Values)
            End Get
        End Property
        Public Property Height As Single
            Get
                Return Values.GetValue("RowHeight", 12.0F)
            End Get
            Set(value As Single)
                Values("RowHeight") = value
            End Set
        End Property
        Public ReadOnly Property Range As Range
            Get
                Return Cells(1).Range
            End Get
        End Property
    End Class

    Public Class Columns
        Implements IEnumerable
        Private ReadOnly pioTable As Table
        Private ReadOnly pioCount As Integer
        Friend Sub New(ByVal table As Table, ByVal count As Integer)
            pioTable = table
            pioCount = count
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pioCount
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Column
            Get
                Return New Column(pioTable, Index)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, pioCount).Select(Function(i) New Column(pioTable, i)).GetEnumerator()
        End Function
    End Class

    Public Class Column
        Private ReadOnly pioTable As Table
        Friend Sub New(ByVal table As Table, ByVal index As Integer)
            pioTable = table
            Me.Index = index
        End Sub
        Public ReadOnly Property Index As Integer
        Public Property Width As Single
            Get
                Return Cells(1).Values.GetValue("ColumnWidth", 100.0F)
            End Get
            Set(value As Single)
                For Each cell As Cell In Cells
                    cell.Values("ColumnWidth") = value
                Next
            End Set
        End Property
        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(pioTable.CellList.Where(Function(c) c.ColumnIndex = Index).ToList())
            End Get
        End Property
    End Class

    ''' <summary>A table's cell: its own text, kept apart from the body's.</summary>
    Public Class Cell
        Inherits StandInObject
        Private ReadOnly pioDocument As Document
        Friend pioText As String = ""

        Friend Sub New(ByVal document As Document, ByVal row As Integer, ByVal column As Integer)
            pioDocument = document
            RowIndex = row
            ColumnIndex = column
        End Sub

        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer

        Public ReadOnly Property Range As CellRange
            Get
                Return New CellRange(pioDocument, Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Values)
            End Get
        End Property

        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(Values)
            End Get
        End Property

        Public Property VerticalAlignment As WdCellVerticalAlignment
            Get
                Return GetValue("VerticalAlignment", WdCellVerticalAlignment.wdCellAlignVerticalTop)
            End Get
            Set(value As WdCellVerticalAlignment)
                SetValue("VerticalAlignment", value)
            End Set
        End Property
    End Class

    ''' <summary>A cell's range: its text, ended by the end-of-cell mark (Chr(13) Chr(7)).</summary>
    Public Class CellRange
        Inherits Range
        Private ReadOnly pioCell As Cell
        Friend Sub New(ByVal document As Document, ByVal cell As Cell)
            MyBase.New(document, 0, 0)
            pioCell = cell
        End Sub
        Public Overrides Property Text As String
            Get
                Return pioCell.pioText & vbCr & ChrW(7)
            End Get
            Set(value As String)
                pioCell.pioText = value
                pioDocument.Saved = False
            End Set
        End Property
    End Class

    Public Class Shapes
        Implements IEnumerable
        Private ReadOnly pioDocument As Document

        Friend Sub New(ByVal document As Document)
            pioDocument = document
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioDocument.ShapeList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
            Get
                ' A missing name throws InvalidOperationException here, not the COM error Word
                ' raises for a member that does not exist.
                If TypeOf Index Is String Then Return pioDocument.ShapeList.First(Function(s) s.Name = CStr(Index))
                Return pioDocument.ShapeList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioDocument.ShapeList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A drawing shape of a document, its state a property bag.</summary>
    Public Class Shape
        Inherits StandInObject
        Private ReadOnly pioDocument As Document

        Friend Sub New(ByVal document As Document)
            pioDocument = document
            TextFrame = New TextFrame(document)
        End Sub

        Public ReadOnly Property TextFrame As TextFrame
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public ReadOnly Property WrapFormat As New WrapFormat
        Public ReadOnly Property Shadow As New ShadowFormat
        Public ReadOnly Property Line As New LineFormat

        ''' <summary>
        ''' RelativeToOriginalSize and Scale are ignored, and the width is always scaled from the
        ''' current size. In Word, a picture is scaled from its original size when
        ''' RelativeToOriginalSize is true.
        ''' </summary>
        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As Integer, Optional ByRef Scale As Object = Nothing)
            Width *= Factor
        End Sub

        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As Integer, Optional ByRef Scale As Object = Nothing)
            Height *= Factor
        End Sub

        Public Property Name As String
            Get
                Return GetValue("Name", "")
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property

        ''' <summary>MsoShapeType (1: msoAutoShape, 17: msoTextBox).</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return GetValue("Type", 1)
            End Get
        End Property

        ''' <summary>MsoAutoShapeType (1: rectangle, 9: oval…).</summary>
        Public Property AutoShapeType As Integer
            Get
                Return GetValue("AutoShapeType", 1)
            End Get
            Set(value As Integer)
                SetValue("AutoShapeType", value)
            End Set
        End Property

        Public Property Left As Single
            Get
                Return GetValue("Left", 0.0F)
            End Get
            Set(value As Single)
                SetValue("Left", value)
            End Set
        End Property

        Public Property Top As Single
            Get
                Return GetValue("Top", 0.0F)
            End Get
            Set(value As Single)
                SetValue("Top", value)
            End Set
        End Property

        Public Property Width As Single
            Get
                Return GetValue("Width", 0.0F)
            End Get
            Set(value As Single)
                SetValue("Width", value)
            End Set
        End Property

        Public Property Height As Single
            Get
                Return GetValue("Height", 0.0F)
            End Get
            Set(value As Single)
                SetValue("Height", value)
            End Set
        End Property

        Public Sub Delete()
            pioDocument.ShapeList.Remove(Me)
        End Sub
    End Class

    Public Class TextFrame
        Friend Sub New(ByVal document As Document)
            TextRange = New TextFrameRange(document)
        End Sub
        Public ReadOnly Property TextRange As TextFrameRange
        Public ReadOnly Property HasText As Boolean
            Get
                Return TextRange.Text <> ""
            End Get
        End Property
    End Class

    ''' <summary>The text of a shape, kept apart from the body's.</summary>
    Public Class TextFrameRange
        Inherits Range
        Private pioText As String = ""
        Friend Sub New(ByVal document As Document)
            MyBase.New(document, 0, 0)
        End Sub
        Public Overrides Property Text As String
            Get
                Return pioText
            End Get
            Set(value As String)
                pioText = value
            End Set
        End Property
    End Class

    Public Class Sections
        Implements IEnumerable
        Private ReadOnly pioList As List(Of Section)
        Friend Sub New(ByVal list As List(Of Section))
            pioList = list
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Section
            Get
                Return pioList(Index - 1)
            End Get
        End Property
        Public ReadOnly Property First As Section
            Get
                Return pioList(0)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Section
        Private ReadOnly pioDocument As Document
        Friend ReadOnly HeaderFooterList As New List(Of HeaderFooter)

        Friend Sub New(ByVal document As Document)
            pioDocument = document
        End Sub

        Friend Function [Get](ByVal header As Boolean, ByVal index As WdHeaderFooterIndex) As HeaderFooter
            Dim found As HeaderFooter = HeaderFooterList.FirstOrDefault(Function(h) h.IsHeader = header AndAlso h.Index = index)
            If found Is Nothing Then
                found = New HeaderFooter(pioDocument, header, index)
                HeaderFooterList.Add(found)
            End If
            Return found
        End Function

        Public ReadOnly Property Headers As HeadersFooters
            Get
                Return New HeadersFooters(Me, True)
            End Get
        End Property

        Public ReadOnly Property Footers As HeadersFooters
            Get
                Return New HeadersFooters(Me, False)
            End Get
        End Property

        ''' <summary>
        ''' One PageSetup serves every section here, unlike Word, where each section has its own
        ''' page setup.
        ''' </summary>
        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return pioDocument.PageSetup
            End Get
        End Property
    End Class

    Public Class HeadersFooters
        Private ReadOnly pioSection As Section
        Private ReadOnly pioHeader As Boolean
        Friend Sub New(ByVal section As Section, ByVal header As Boolean)
            pioSection = section
            pioHeader = header
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return pioSection.Get(pioHeader, Index)
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Private ReadOnly pioDocument As Document
        Friend pioText As String = ""

        Friend Sub New(ByVal document As Document, ByVal header As Boolean, ByVal index As WdHeaderFooterIndex)
            pioDocument = document
            IsHeader = header
            Me.Index = index
        End Sub

        Public ReadOnly Property IsHeader As Boolean
        Public ReadOnly Property Index As WdHeaderFooterIndex
        Public ReadOnly Property PageNumbers As New PageNumbers
        Public Property LinkToPrevious As Boolean = True

        ''' <summary>
        ''' This returns the body's shapes, unlike Word, where a header's or footer's Shapes holds
        ''' the shapes in the document's headers and footers.
        ''' </summary>
        Public ReadOnly Property Shapes As Shapes
            Get
                Return pioDocument.Shapes
            End Get
        End Property

        ''' <summary>
        ''' Exists is read-only and false until text is set, unlike Word, where it can be set and
        ''' the primary header and footer exist in every new document.
        ''' </summary>
        Public ReadOnly Property Exists As Boolean
            Get
                Return pioText <> ""
            End Get
        End Property

        Public ReadOnly Property Range As HeaderFooterRange
            Get
                Return New HeaderFooterRange(pioDocument, Me)
            End Get
        End Property
    End Class

    ''' <summary>A header's or footer's text, kept apart from the body's.</summary>
    Public Class HeaderFooterRange
        Inherits Range
        Private ReadOnly pioHeaderFooter As HeaderFooter
        Friend Sub New(ByVal document As Document, ByVal headerFooter As HeaderFooter)
            MyBase.New(document, 0, 0)
            pioHeaderFooter = headerFooter
        End Sub
        Public Overrides Property Text As String
            Get
                Return pioHeaderFooter.pioText & vbCr
            End Get
            Set(value As String)
                pioHeaderFooter.pioText = value.TrimEnd(ChrW(13))
                pioDocument.Saved = False
            End Set
        End Property
    End Class

End Namespace
