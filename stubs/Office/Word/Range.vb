' Stand-in for Word's object model (Microsoft.Office.Interop.Word): ranges of a document's text,
' its paragraphs with their format and font, and the selection.
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>A stretch [Start, End) of a document's text.</summary>
    Public Class Range
        Protected ReadOnly pioDocument As Document
        Protected pioStart As Integer
        Protected pioEnd As Integer

        Friend Sub New(ByVal document As Document, ByVal start As Integer, ByVal [end] As Integer)
            pioDocument = document
            pioStart = start
            pioEnd = Math.Max(start, [end])
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return pioDocument
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return pioDocument.Application
            End Get
        End Property

        ''' <summary>The document's page setup (one for the whole document here).</summary>
        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return pioDocument.PageSetup
            End Get
        End Property

        ''' <summary>The document's sections (the range is taken to span them all).</summary>
        Public ReadOnly Property Sections As Sections
            Get
                Return pioDocument.Sections
            End Get
        End Property

        Public Overridable Property Start As Integer
            Get
                Return pioStart
            End Get
            Set(value As Integer)
                ' Setting Start past End leaves End where it is here, unlike Word, which moves End
                ' up to the new Start; setting End below Start likewise never moves Start.
                pioStart = value
            End Set
        End Property

        Public Overridable Property [End] As Integer
            Get
                Return pioEnd
            End Get
            Set(value As Integer)
                pioEnd = value
            End Set
        End Property

        Public Overridable Property Text As String
            Get
                Dim full As String = pioDocument.Text
                Dim s As Integer = Math.Min(pioStart, full.Length)
                Return full.Substring(s, Math.Min(pioEnd, full.Length) - s)
            End Get
            Set(value As String)
                pioDocument.ReplaceText(pioStart, pioEnd, value)
                pioEnd = pioStart + value.Length
            End Set
        End Property

        Friend ReadOnly Property CoveredParagraphs As List(Of Paragraph)
            Get
                Return pioDocument.ParagraphsIn(pioStart, pioEnd)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(CoveredParagraphs)
            End Get
        End Property

        ''' <summary>The font of the paragraphs of the range: read from the first, set on all.</summary>
        Public ReadOnly Property Font As Font
            Get
                ' Font values are kept per paragraph, not per character, and a mixed range reads
                ' the first paragraph's value, whereas Word reports a mixed value as undefined.
                Return New Font(CoveredParagraphs.Select(Function(p) p.Font.Values).ToList())
            End Get
        End Property

        Public ReadOnly Property ListFormat As ListFormat
            Get
                Return New ListFormat(CoveredParagraphs(0))
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                ' All of the document's fields, whereas Word gives only the fields within the
                ' range.
                Return pioDocument.Fields
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(CoveredParagraphs.Select(Function(p) p.Values).ToList())
            End Get
        End Property

        ''' <summary>The style of the range's first paragraph; setting it styles all of them.</summary>
        Public Property Style As Object
            Get
                Return pioDocument.Styles(CoveredParagraphs(0).StyleName)
            End Get
            Set(value As Object)
                Dim name As String = If(TypeOf value Is Style, DirectCast(value, Style).NameLocal, CStr(value))
                For Each p As Paragraph In CoveredParagraphs
                    p.StyleName = name
                Next
            End Set
        End Property

        Public ReadOnly Property Words As Words
            Get
                Return New Words(pioDocument, pioStart, Text)
            End Get
        End Property

        Public ReadOnly Property Sentences As Words
            Get
                Return New Words(pioDocument, pioStart, Text, "[^.!?\r]+[.!?]*\s*|\r")
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(CoveredParagraphs(0).Values)
            End Get
        End Property

        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(CoveredParagraphs(0).Values)
            End Get
        End Property

        Public Property HighlightColorIndex As Integer
            Get
                Return CoveredParagraphs(0).Values.GetValue("HighlightColorIndex", 0)
            End Get
            Set(value As Integer)
                For Each p As Paragraph In CoveredParagraphs
                    p.Values("HighlightColorIndex") = value
                Next
            End Set
        End Property

        ''' <summary>The cells of the document's tables.</summary>
        Public Overridable ReadOnly Property Cells As Cells
            Get
                Return New Cells(pioDocument.TableList.SelectMany(Function(t) t.CellList).ToList())
            End Get
        End Property

        Public Overridable ReadOnly Property Rows As Rows
            Get
                ' The first table of the document, whatever the range covers, unlike Word, which
                ' gives the rows of the table the range is in.
                Return pioDocument.TableList(0).Rows
            End Get
        End Property

        Public Overridable ReadOnly Property Columns As Columns
            Get
                Return pioDocument.TableList(0).Columns
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                ' All of the document's inline shapes, whereas Word gives only those within the
                ' range.
                Return pioDocument.InlineShapes
            End Get
        End Property

        Public ReadOnly Property ContentControls As ContentControls
            Get
                Return New ContentControls(pioDocument.ContentControls, Me)
            End Get
        End Property

        Public ReadOnly Property FormFields As New StandInCollection(Of Object)
        Public ReadOnly Property Subdocuments As New Subdocuments

        Public ReadOnly Property Characters As Characters
            Get
                Return New Characters(pioDocument, pioStart, Text)
            End Get
        End Property

        Public ReadOnly Property Find As Find
            Get
                Return New Find(Me)
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return New Bookmarks(pioDocument, Me)
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                ' All of the document's tables, whereas Word gives only those within the range.
                Return pioDocument.Tables
            End Get
        End Property

        Public Sub [Select]()
            pioDocument.ActiveWindow.Selection.SetRange(pioStart, pioEnd)
        End Sub

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            pioStart = Start
            pioEnd = [End]
        End Sub

        Public Sub InsertAfter(ByVal Text As String)
            pioDocument.ReplaceText(pioEnd, pioEnd, Text)
            pioEnd += Text.Length
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub

        Public Sub Delete()
            Text = ""
        End Sub

        Public Function Information(ByVal Type As WdInformation) As Object
            Select Case Type
                Case WdInformation.wdFirstCharacterLineNumber
                    ' Counts the paragraph marks before Start, plus one, from the document's
                    ' start; with Start after two marks this gives 3. Word counts laid-out lines
                    ' instead, so wrapped text makes the two differ.
                    Return pioDocument.Text.Substring(0, Math.Min(pioStart, pioDocument.Text.Length)).Count(Function(c) c = vbCr) + 1
                Case WdInformation.wdActiveEndPageNumber, WdInformation.wdActiveEndAdjustedPageNumber
                    ' Pages come only from page-break characters before End, with no layout. The
                    ' adjusted number equals the plain one here, whereas Word applies the
                    ' section's starting page number to it.
                    Return pioDocument.Text.Substring(0, Math.Min(pioEnd, pioDocument.Text.Length)).Count(Function(c) c = ChrW(12)) + 1
                Case WdInformation.wdNumberOfPagesInDocument
                    ' One page, and one more after each page break (Chr 12) of the document.
                    Return pioDocument.Text.Count(Function(c) c = ChrW(12)) + 1
                Case Else
                    ' Any other kind of information gives 0 here rather than what Word reports for
                    ' it.
                    Return 0
            End Select
        End Function

    End Class

    ''' <summary>The selection of a document's window.</summary>
    Public Class Selection
        Inherits Range

        Friend Sub New(ByVal document As Document)
            MyBase.New(document, 0, 0)
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(pioDocument, pioStart, pioEnd)
            End Get
        End Property

        Public Sub HomeKey(Optional ByRef Unit As Object = Nothing, Optional ByRef Extend As Object = Nothing)
            ' Unit and Extend are ignored, and the selection always collapses to the document's
            ' start. Word by default moves to the start of the current line and can extend the
            ' selection.
            pioStart = 0
            pioEnd = 0
        End Sub

        Public Sub EndKey(Optional ByRef Unit As Object = Nothing, Optional ByRef Extend As Object = Nothing)
            ' Unit and Extend are ignored here too. The selection collapses just before the last
            ' character, which is the final paragraph mark when the text ends with one; empty text
            ' gives -1.
            pioStart = pioDocument.Text.Length - 1
            pioEnd = pioStart
        End Sub

        Public Function [GoTo](Optional ByRef What As Object = Nothing, Optional ByRef Which As Object = Nothing, Optional ByRef Count As Object = Nothing, Optional ByRef Name As Object = Nothing) As Range
            ' Only bookmarks and lines are handled, and Which is ignored, so every move is
            ' absolute. A line here is a paragraph, not a laid-out line as in Word.
            If Given(What) AndAlso CInt(What) = WdGoToItem.wdGoToBookmark Then
                Dim target As Range = pioDocument.Bookmarks(Name).Range
                SetRange(target.Start, target.End)
            ElseIf Given(What) AndAlso CInt(What) = WdGoToItem.wdGoToLine AndAlso Given(Count) Then
                ' A Count past the last paragraph clamps to it, so Count 5 with 3 paragraphs lands
                ' on the third. A Count of 0 or less gives index -1.
                Dim p As Paragraph = pioDocument.ParagraphList(Math.Min(CInt(Count), pioDocument.ParagraphList.Count) - 1)
                SetRange(pioDocument.StartOf(p), pioDocument.StartOf(p))
            Else
                ' Any other item, or a line without Count, goes to the document's start instead of
                ' to the page, section or other target Word would find.
                SetRange(0, 0)
            End If
            Return Range
        End Function

        Public ReadOnly Property Editors As New StandInCollection(Of Object)

    End Class

    Public Class Paragraphs
        Implements IEnumerable

        Private ReadOnly pioList As List(Of Paragraph)

        Friend Sub New(ByVal list As List(Of Paragraph))
            pioList = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
            Get
                Return pioList(Index - 1)
            End Get
        End Property

        Public Property Alignment As WdParagraphAlignment
            Get
                Return New ParagraphFormat(pioList.Select(Function(p) p.Values).ToList()).Alignment
            End Get
            Set(value As WdParagraphAlignment)
                With New ParagraphFormat(pioList.Select(Function(p) p.Values).ToList())
                    .Alignment = value
                End With
            End Set
        End Property

        Public Property LeftIndent As Single
            Get
                Return New ParagraphFormat(pioList.Select(Function(p) p.Values).ToList()).LeftIndent
            End Get
            Set(value As Single)
                With New ParagraphFormat(pioList.Select(Function(p) p.Values).ToList())
                    .LeftIndent = value
                End With
            End Set
        End Property

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(pioList.Select(Function(p) p.Values).ToList())
            End Get
        End Property

        Public ReadOnly Property First As Paragraph
            Get
                Return pioList(0)
            End Get
        End Property

        Public ReadOnly Property Last As Paragraph
            Get
                Return pioList(pioList.Count - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A paragraph: its text (without its mark), style, format and font.</summary>
    Public Class Paragraph
        Inherits StandInObject

        Private ReadOnly pioDocument As Document
        Friend pioText As String = ""
        Friend ReadOnly Font As New Font(Nothing)

        Friend Sub New(ByVal document As Document)
            pioDocument = document
        End Sub

        Friend Function CopyFormat() As Paragraph
            Dim copy As New Paragraph(pioDocument)
            For Each pair As KeyValuePair(Of String, Object) In Values
                copy.Values(pair.Key) = pair.Value
            Next
            For Each pair As KeyValuePair(Of String, Object) In Font.Values
                copy.Font.Values(pair.Key) = pair.Value
            Next
            Return copy
        End Function

        Friend Property StyleName As String
            Get
                Return GetValue("Style", "Normal")
            End Get
            Set(value As String)
                SetValue("Style", value)
                pioDocument.Saved = False
            End Set
        End Property

        ''' <summary>The paragraph with its mark.</summary>
        Public ReadOnly Property Range As Range
            Get
                Dim start As Integer = pioDocument.StartOf(Me)
                Return New Range(pioDocument, start, start + pioText.Length + 1)
            End Get
        End Property

        Public Property Style As Object
            Get
                Return Range.Style
            End Get
            Set(value As Object)
                Range.Style = value
            End Set
        End Property

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(New List(Of PropertyBag) From {Values})
            End Get
        End Property

        Public Property Alignment As WdParagraphAlignment
            Get
                Return Format.Alignment
            End Get
            Set(value As WdParagraphAlignment)
                Format.Alignment = value
            End Set
        End Property

        Public Property OutlineLevel As WdOutlineLevel
            Get
                Return Format.OutlineLevel
            End Get
            Set(value As WdOutlineLevel)
                Format.OutlineLevel = value
            End Set
        End Property

        Public Function [Next](Optional ByRef Count As Object = Nothing) As Paragraph
            Dim index As Integer = pioDocument.ParagraphList.IndexOf(Me) + If(Given(Count), CInt(Count), 1)
            If index >= pioDocument.ParagraphList.Count Then Return Nothing
            Return pioDocument.ParagraphList(index)
        End Function

        Public Function Previous(Optional ByRef Count As Object = Nothing) As Paragraph
            Dim index As Integer = pioDocument.ParagraphList.IndexOf(Me) - If(Given(Count), CInt(Count), 1)
            If index < 0 Then Return Nothing
            Return pioDocument.ParagraphList(index)
        End Function
    End Class

    ''' <summary>The format of paragraphs: read from the first, set on all.</summary>
    Public Class ParagraphFormat
        Private ReadOnly pioParagraphs As List(Of PropertyBag)

        Friend Sub New(ByVal paragraphs As List(Of PropertyBag))
            pioParagraphs = paragraphs
        End Sub

        Private Function [Get](Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Return pioParagraphs(0).GetValue(name, defaultValue)
        End Function

        Private Sub [Set](ByVal name As String, ByVal value As Object)
            For Each p As PropertyBag In pioParagraphs
                p(name) = value
            Next
        End Sub

        Public Property Alignment As WdParagraphAlignment
            Get
                Return [Get]("Alignment", WdParagraphAlignment.wdAlignParagraphLeft)
            End Get
            Set(value As WdParagraphAlignment)
                [Set]("Alignment", value)
            End Set
        End Property

        Public Property OutlineLevel As WdOutlineLevel
            Get
                Return [Get]("OutlineLevel", Style.LevelOf([Get]("Style", "Normal")))
            End Get
            Set(value As WdOutlineLevel)
                [Set]("OutlineLevel", value)
            End Set
        End Property

        Public Property SpaceBefore As Single
            Get
                Return [Get]("SpaceBefore", 0.0F)
            End Get
            Set(value As Single)
                [Set]("SpaceBefore", value)
            End Set
        End Property

        Public Property SpaceAfter As Single
            Get
                Return [Get]("SpaceAfter", 8.0F)
            End Get
            Set(value As Single)
                [Set]("SpaceAfter", value)
            End Set
        End Property

        Public Property LeftIndent As Single
            Get
                Return [Get]("LeftIndent", 0.0F)
            End Get
            Set(value As Single)
                [Set]("LeftIndent", value)
            End Set
        End Property

        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(pioParagraphs(0))
            End Get
        End Property

        Public Property FirstLineIndent As Single
            Get
                Return [Get]("FirstLineIndent", 0.0F)
            End Get
            Set(value As Single)
                [Set]("FirstLineIndent", value)
            End Set
        End Property
    End Class

    ''' <summary>A font, over the font values of one or more paragraphs: read from the first, set on all.</summary>
    Public Class Font
        Friend ReadOnly Values As PropertyBag
        Private ReadOnly pioBags As List(Of PropertyBag)

        Friend Sub New(ByVal bags As List(Of PropertyBag))
            If bags Is Nothing Then
                Values = New PropertyBag
                pioBags = New List(Of PropertyBag) From {Values}
            Else
                pioBags = bags
                Values = bags(0)
            End If
        End Sub

        Private Function [Get](Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Return Values.GetValue(name, defaultValue)
        End Function

        Private Sub [Set](ByVal name As String, ByVal value As Object)
            For Each bag As PropertyBag In pioBags
                bag(name) = value
            Next
        End Sub

        Public Property Name As String
            Get
                Return [Get]("Name", "Calibri")
            End Get
            Set(value As String)
                [Set]("Name", value)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return [Get]("Size", 11.0F)
            End Get
            Set(value As Single)
                [Set]("Size", value)
            End Set
        End Property

        Public Property Bold As Integer
            Get
                Return [Get]("Bold", 0)
            End Get
            Set(value As Integer)
                [Set]("Bold", If(value <> 0, -1, 0))
            End Set
        End Property

        Public Property Italic As Integer
            Get
                Return [Get]("Italic", 0)
            End Get
            Set(value As Integer)
                [Set]("Italic", If(value <> 0, -1, 0))
            End Set
        End Property

        Public Property Underline As Integer
            Get
                Return [Get]("Underline", 0)
            End Get
            Set(value As Integer)
                [Set]("Underline", value)
            End Set
        End Property

        Public Property Color As WdColor
            Get
                Return [Get]("Color", WdColor.wdColorAutomatic)
            End Get
            Set(value As WdColor)
                [Set]("Color", value)
            End Set
        End Property

        Public ReadOnly Property TextShadow As ShadowFormat
            Get
                Return New ShadowFormat(Values, "TextShadow")
            End Get
        End Property

        Public ReadOnly Property TextColor As ColorFormat
            Get
                Return New ColorFormat(Values, "TextColor")
            End Get
        End Property

        Public Property AllCaps As Integer
            Get
                Return [Get]("AllCaps", 0)
            End Get
            Set(value As Integer)
                [Set]("AllCaps", value)
            End Set
        End Property

        Public Property SmallCaps As Integer
            Get
                Return [Get]("SmallCaps", 0)
            End Get
            Set(value As Integer)
                [Set]("SmallCaps", value)
            End Set
        End Property
    End Class

    ''' <summary>Finds a text in a range; a match narrows the range to it.</summary>
    Public Class Find
        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal range As Range)
            pioRange = range
        End Sub

        Public Property Text As String = ""
        Public Property MatchCase As Boolean
        Public Property MatchWholeWord As Boolean
        Public Property Forward As Boolean = True
        Public Property Wrap As Integer
        Public Property Format As Boolean
        Public ReadOnly Property Found As Boolean
            Get
                Return pioFound
            End Get
        End Property
        Private pioFound As Boolean

        Public ReadOnly Property Replacement As New Replacement

        ''' <summary>
        ''' Empty body, so formatting never takes part in the search here.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub

        Public Function Execute(Optional ByRef FindText As Object = Nothing, Optional ByRef MatchCase As Object = Nothing, Optional ByRef MatchWholeWord As Object = Nothing,
                                Optional ByRef MatchWildcards As Object = Nothing, Optional ByRef MatchSoundsLike As Object = Nothing, Optional ByRef MatchAllWordForms As Object = Nothing,
                                Optional ByRef Forward As Object = Nothing, Optional ByRef Wrap As Object = Nothing, Optional ByRef Format As Object = Nothing,
                                Optional ByRef ReplaceWith As Object = Nothing, Optional ByRef Replace As Object = Nothing) As Boolean
            ' Only the text and MatchCase take part. MatchWholeWord, wildcards, Forward, Wrap and
            ' Format are ignored, and the search looks only forward from the range's start.
            Dim what As String = If(Given(FindText), CStr(FindText), Text)
            Dim comparison As StringComparison = If(If(Given(MatchCase), CBool(MatchCase), Me.MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim index As Integer = pioRange.Text.IndexOf(what, comparison)
            pioFound = index >= 0 AndAlso what <> ""
            If pioFound Then
                Dim start As Integer = pioRange.Start + index
                pioRange.SetRange(start, start + what.Length)
                ' Replaces the first match only, even when wdReplaceAll is passed, unlike Word,
                ' which replaces every match. Replacement.Text is never read, so only ReplaceWith
                ' supplies the new text.
                If Given(ReplaceWith) AndAlso Given(Replace) AndAlso CInt(Replace) <> 0 Then pioRange.Text = CStr(ReplaceWith)
            End If
            Return pioFound
        End Function
    End Class

    ''' <summary>What Find puts in place of the text it finds.</summary>
    Public Class Replacement
        Public Property Text As String = ""
        Public Sub ClearFormatting()
        End Sub
    End Class

    ''' <summary>The words of a range (each with the spaces after it, as Word gives them).</summary>
    Public Class Words
        Implements IEnumerable
        Private ReadOnly pioRanges As New List(Of Range)

        Friend Sub New(ByVal document As Document, ByVal start As Integer, ByVal text As String, Optional ByVal pattern As String = "\w+\s*|[^\w\s]\s*|\r")
            For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, pattern)
                If document Is Nothing Then
                    ' A text of its own (a field's result…): its pieces keep their text.
                    pioRanges.Add(New TextOnlyRange With {.Text = match.Value})
                Else
                    pioRanges.Add(New Range(document, start + match.Index, start + match.Index + match.Length))
                End If
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioRanges.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Return pioRanges(Index - 1)
            End Get
        End Property

        Public ReadOnly Property First As Range
            Get
                Return pioRanges(0)
            End Get
        End Property

        Public ReadOnly Property Last As Range
            Get
                Return pioRanges(pioRanges.Count - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioRanges.GetEnumerator()
        End Function
    End Class

    Public Class Characters
        Implements IEnumerable
        Private ReadOnly pioRanges As New List(Of Range)

        Friend Sub New(ByVal document As Document, ByVal start As Integer, ByVal text As String)
            For i As Integer = 0 To text.Length - 1
                pioRanges.Add(New Range(document, start + i, start + i + 1))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioRanges.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Return pioRanges(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioRanges.GetEnumerator()
        End Function
    End Class

End Namespace
