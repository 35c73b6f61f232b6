' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the text of a shape,
' as paragraphs each with its character and paragraph format, and the ranges that read and change it.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class TextFrame
        Inherits Node

        Public ReadOnly Property Ruler As Ruler
            Get
                Return Part(Of Ruler)("Ruler")
            End Get
        End Property

        Public Property VerticalAnchor As MsoVerticalAnchor
            Get
                Return GetValue(Of MsoVerticalAnchor)("VerticalAnchor", MsoVerticalAnchor.msoAnchorTop)
            End Get
            Set(ByVal value As MsoVerticalAnchor)
                SetValue("VerticalAnchor", value)
            End Set
        End Property

        Private pioShared As Microsoft.Office.Core.TextFrame2
        Private pioSynced As String

        ''' <summary>Office's shared text object of this text, holding the same text (see TextFrame2).</summary>
        Friend ReadOnly Property [Shared] As Microsoft.Office.Core.TextFrame2
            Get
                If pioShared Is Nothing Then
                    pioShared = New Microsoft.Office.Core.TextFrame2()
                    pioSynced = Nothing
                End If
                Dim mine As String = OwnText()
                If mine <> pioSynced Then
                    pioShared.TextRange.Text = mine
                    pioSynced = mine
                End If
                Return pioShared
            End Get
        End Property

        Private Function OwnText() As String
            Return String.Join(vbCr, Children("Paragraphs").Cast(Of Paragraph).Select(Function(p) p.Text))
        End Function

        Friend ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                If pioShared IsNot Nothing AndAlso pioShared.TextRange.Text <> pioSynced Then
                    ' Changed through TextRange2: this side takes its text.
                    pioSynced = pioShared.TextRange.Text
                    Replace(0, Math.Max(1, Children("Paragraphs").Count), pioSynced)
                    pioSynced = OwnText()
                End If
                Dim l = Children("Paragraphs")
                If l.Count = 0 Then AddChild(Of Paragraph)("Paragraphs")
                Return l.Cast(Of Paragraph).ToList()
            End Get
        End Property

        ''' <summary>Replaces the paragraphs covered by the old ones with the lines of the text; the new paragraphs take the format of the first replaced one.</summary>
        Friend Sub Replace(ByVal first As Integer, ByVal count As Integer, ByVal text As String)
            Dim l = Children("Paragraphs")
            If l.Count = 0 Then AddChild(Of Paragraph)("Paragraphs")
            Dim lines As String() = text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Split(ChrW(13))
            Dim model As Paragraph = CType(l(Math.Min(first, l.Count - 1)), Paragraph)
            For i As Integer = 0 To lines.Length - 1
                Dim p As Paragraph
                If i < count AndAlso first + i < l.Count Then
                    p = CType(l(first + i), Paragraph)
                Else
                    p = CType(model.CloneNode(), Paragraph)
                    p.pioParent = Me
                    l.Insert(first + i, p)
                End If
                p.Text = lines(i)
            Next
            For i As Integer = count - 1 To lines.Length Step -1
                If first + i < l.Count Then l.RemoveAt(first + i)
            Next
        End Sub

        ''' <summary>All the text, whatever it becomes.</summary>
        Public ReadOnly Property TextRange As TextRange
            Get
                Return New TextRange(Me, 0, Integer.MaxValue)
            End Get
        End Property

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(TextRange.Text = "", MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
        End Property

        ''' <summary>The hyperlinks on the text: one per stretch of a paragraph whose runs lead to the same place, that stretch its text to display.</summary>
        Friend Function Hyperlinks() As List(Of Hyperlink)
            Dim found As New List(Of Hyperlink)
            For Each p As Paragraph In Paragraphs
                Dim offset As Integer = 0
                Dim current As Hyperlink = Nothing
                For Each r As TextFormat In p.RunsIn(0, p.Text.Length)
                    Dim n As Integer = r.Get(Of Integer)("Length", 0)
                    Dim h As Hyperlink = r.ClickHyperlink()
                    If h Is Nothing Then
                        current = Nothing
                    ElseIf current IsNot Nothing AndAlso (h Is current OrElse (h.Address = current.Address AndAlso h.SubAddress = current.SubAddress)) Then
                        current.pioRangeText &= p.Text.Substring(offset, n)
                    Else
                        current = h
                        current.pioRangeText = p.Text.Substring(offset, n)
                        found.Add(current)
                    End If
                    offset += n
                Next
            Next
            Return found
        End Function
    End Class

    ''' <summary>
    ''' The shape's text as Office's shared text object (TextRange2). Both views hold the same text:
    ''' the text last changed through one is what the other reads. Formats set through TextRange2
    ''' stay on its side.
    ''' </summary>
    Public Class TextFrame2
        Private ReadOnly pioFrame As TextFrame

        Friend Sub New(ByVal frame As TextFrame)
            pioFrame = frame
        End Sub

        Public ReadOnly Property TextRange As TextRange2
            Get
                Return pioFrame.Shared.TextRange
            End Get
        End Property

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return pioFrame.HasText
            End Get
        End Property

        Public ReadOnly Property ThreeD As ThreeDFormat
            Get
                Return pioFrame.Shared.ThreeD
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One paragraph: its text (without the paragraph mark), indent level, paragraph format, and the
    ''' character formats of its text as runs (each run a format with the Length of text it covers).
    ''' </summary>
    Public Class Paragraph
        Inherits Node

        ''' <summary>The text; set as a whole, the runs keep their formats as far as the new text goes.</summary>
        Friend Property Text As String
            Get
                Return GetValue(Of String)("Text", "")
            End Get
            Set(ByVal value As String)
                SetValue("Text", value)
                FitRuns()
            End Set
        End Property

        Friend Property IndentLevel As Integer
            Get
                Return GetValue(Of Integer)("IndentLevel", 1)
            End Get
            Set(ByVal value As Integer)
                SetValue("IndentLevel", value)
            End Set
        End Property

        Friend ReadOnly Property Format As TextFormat
            Get
                Return Part(Of TextFormat)("Format")
            End Get
        End Property

        ''' <summary>Makes the runs cover the text exactly: the last run grows or the runs past the end go.</summary>
        Private Sub FitRuns()
            Dim runs = Children("Runs")
            If runs.Count = 0 Then AddChild(Of TextFormat)("Runs")
            Dim left As Integer = Text.Length
            For i As Integer = 0 To runs.Count - 1
                Dim r As TextFormat = CType(runs(i), TextFormat)
                If i = runs.Count - 1 Then
                    r.Set("Length", left)
                Else
                    Dim n As Integer = Math.Min(r.Get(Of Integer)("Length", 0), left)
                    r.Set("Length", n)
                    left -= n
                End If
            Next
            For i As Integer = runs.Count - 1 To 1 Step -1
                If CType(runs(i), TextFormat).Get(Of Integer)("Length", 0) = 0 Then runs.RemoveAt(i)
            Next
        End Sub

        ''' <summary>Splits the run that spans the position, so that a run starts there.</summary>
        Private Sub SplitAt(ByVal position As Integer)
            Dim runs = Children("Runs")
            Dim offset As Integer = 0
            For i As Integer = 0 To runs.Count - 1
                Dim r As TextFormat = CType(runs(i), TextFormat)
                Dim n As Integer = r.Get(Of Integer)("Length", 0)
                If position > offset AndAlso position < offset + n Then
                    Dim rest As TextFormat = CType(r.CloneNode(), TextFormat)
                    rest.pioParent = Me
                    r.Set("Length", position - offset)
                    rest.Set("Length", offset + n - position)
                    runs.Insert(i + 1, rest)
                    Return
                End If
                offset += n
            Next
        End Sub

        ''' <summary>The runs of the characters start to start + length - 1 (the run at start when length is 0).</summary>
        Friend Function RunsIn(ByVal start As Integer, ByVal length As Integer) As TextFormat()
            FitRuns()
            SplitAt(start)
            SplitAt(start + length)
            Dim found As New List(Of TextFormat)
            Dim offset As Integer = 0
            For Each r As TextFormat In Children("Runs")
                Dim n As Integer = r.Get(Of Integer)("Length", 0)
                If (length > 0 AndAlso offset >= start AndAlso offset + n <= start + length) OrElse (length = 0 AndAlso found.Count = 0 AndAlso offset + n >= start) Then found.Add(r)
                offset += n
            Next
            If found.Count = 0 Then found.Add(CType(Children("Runs").Last(), TextFormat))
            Return found.ToArray()
        End Function

        ''' <summary>Replaces the characters start to start + length - 1; the new text takes the format of the first one replaced.</summary>
        Friend Sub ReplaceChars(ByVal start As Integer, ByVal length As Integer, ByVal newText As String)
            Dim model As TextFormat = CType(RunsIn(start, length)(0).CloneNode(), TextFormat)
            Dim runs = Children("Runs")
            Dim offset As Integer = 0
            Dim at As Integer = -1
            For i As Integer = runs.Count - 1 To 0 Step -1
                offset = runs.Take(i).Sum(Function(r) CType(r, TextFormat).Get(Of Integer)("Length", 0))
                If length > 0 AndAlso offset >= start AndAlso offset < start + length Then
                    runs.RemoveAt(i)
                    at = i
                ElseIf at < 0 AndAlso offset + CType(runs(i), TextFormat).Get(Of Integer)("Length", 0) <= start Then
                    at = i + 1
                End If
            Next
            If newText.Length > 0 Then
                model.pioParent = Me
                model.Set("Length", newText.Length)
                runs.Insert(Math.Max(0, Math.Min(at, runs.Count)), model)
            End If
            Dim t As String = Text
            SetValue("Text", t.Substring(0, start) & newText & t.Substring(Math.Min(t.Length, start + length)))
            FitRuns()
        End Sub
    End Class

    ''' <summary>The values of a character and paragraph format (font, colour, alignment, bullet).</summary>
    Public Class TextFormat
        Inherits Node

        Friend Function [Get](Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Return GetValue(Of T)(name, defaultValue)
        End Function

        Friend Sub [Set](ByVal name As String, ByVal value As Object)
            SetValue(name, value)
        End Sub

        ''' <summary>The format of the bullet of a paragraph.</summary>
        Friend ReadOnly Property Bullet As TextFormat
            Get
                Return Part(Of TextFormat)("Bullet")
            End Get
        End Property

        ''' <summary>The click or mouse-over action of a run's text (a hyperlink on the text).</summary>
        Friend Function Action(ByVal activation As PpMouseActivation) As ActionSetting
            Return Part(Of ActionSetting)("Action" & CInt(activation))
        End Function

        ''' <summary>The run's text takes that action, the one of the runs before it in its range.</summary>
        Friend Sub ShareAction(ByVal activation As PpMouseActivation, ByVal setting As ActionSetting)
            SetPart("Action" & CInt(activation), setting)
        End Sub

        ''' <summary>The hyperlink a click on the run's text follows, Nothing when it has none.</summary>
        Friend Function ClickHyperlink() As Hyperlink
            If Not HasPart("Action" & CInt(PpMouseActivation.ppMouseClick)) Then Return Nothing
            Dim a As ActionSetting = Action(PpMouseActivation.ppMouseClick)
            Return If(a.Action = PpActionType.ppActionHyperlink, a.Hyperlink, Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Text of a shape: whole paragraphs (first, count), or characters of one paragraph (start,
    ''' length, 0-based). Its format is that of its paragraphs: read from the first, set on all.
    ''' </summary>
    Public Class TextRange
        Implements IEnumerable

        Private ReadOnly pioFrame As TextFrame
        Private ReadOnly pioFirst As Integer
        Private ReadOnly pioCount As Integer
        Private pioStart As Integer = -1
        Private pioLength As Integer
        Private pioUnits As Integer = -1

        Friend Sub New(ByVal frame As TextFrame, ByVal first As Integer, ByVal count As Integer)
            pioFrame = frame
            pioFirst = first
            pioCount = count
        End Sub

        Friend Sub New(ByVal frame As TextFrame, ByVal paragraph As Integer, ByVal start As Integer, ByVal length As Integer)
            Me.New(frame, paragraph, 1)
            pioStart = start
            pioLength = length
        End Sub

        ''' <summary>The paragraphs of the range (a range of all the text, count MaxValue, follows the text).</summary>
        Private ReadOnly Property Covered As List(Of Paragraph)
            Get
                Return pioFrame.Paragraphs.Skip(pioFirst).Take(pioCount).ToList()
            End Get
        End Property

        Private ReadOnly Property IsWhole As Boolean
            Get
                Return pioStart < 0 AndAlso pioFirst = 0 AndAlso pioCount >= pioFrame.Paragraphs.Count
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return pioFrame
            End Get
        End Property

        Friend ReadOnly Property Shape As Shape
            Get
                Return CType(pioFrame.Parent, Shape)
            End Get
        End Property

        ''' <summary>The text; paragraphs end with a paragraph mark (vbCr) but for the last one of the shape.</summary>
        Public Property Text As String
            Get
                If pioStart >= 0 Then
                    Dim t As String = Covered(0).Text
                    If pioStart >= t.Length Then Return ""
                    Return t.Substring(pioStart, Math.Min(pioLength, t.Length - pioStart))
                End If
                Dim all = pioFrame.Paragraphs
                Dim s As New System.Text.StringBuilder
                For i As Integer = pioFirst To Math.Min(all.Count, pioFirst + pioCount) - 1
                    s.Append(all(i).Text)
                    If i < all.Count - 1 Then s.Append(vbCr)
                Next
                Return s.ToString()
            End Get
            Set(ByVal value As String)
                If pioStart >= 0 Then
                    Dim p As Paragraph = Covered(0)
                    Dim st As Integer = Math.Min(pioStart, p.Text.Length)
                    p.ReplaceChars(st, Math.Min(pioLength, p.Text.Length - st), value)
                    pioLength = value.Length
                Else
                    If value.EndsWith(vbCr) AndAlso Not IsWhole Then value = value.Substring(0, value.Length - 1)
                    pioFrame.Replace(pioFirst, Math.Min(pioCount, pioFrame.Paragraphs.Count - pioFirst), value)
                End If
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return Text.Length
            End Get
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Dim all = pioFrame.Paragraphs
                Dim n As Integer = 1
                For i As Integer = 0 To pioFirst - 1
                    n += all(i).Text.Length + 1
                Next
                Return n + Math.Max(0, pioStart)
            End Get
        End Property

        ''' <summary>The number of paragraphs in the range.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return If(pioUnits >= 0, pioUnits, Covered.Count)
            End Get
        End Property

        Public Property IndentLevel As Integer
            Get
                Return Covered(0).IndentLevel
            End Get
            Set(ByVal value As Integer)
                For Each p In Covered
                    p.IndentLevel = value
                Next
            End Set
        End Property

        ''' <summary>The runs of the range's characters.</summary>
        Private Function CoveredRuns() As TextFormat()
            If pioStart >= 0 Then
                Dim p As Paragraph = Covered(0)
                Dim st As Integer = Math.Min(pioStart, p.Text.Length)
                Return p.RunsIn(st, Math.Min(pioLength, p.Text.Length - st))
            End If
            Return Covered.SelectMany(Function(p) p.RunsIn(0, p.Text.Length)).ToArray()
        End Function

        ''' <summary>The character format of the range, run by run (a value differing from run to run reads as mixed).</summary>
        Public ReadOnly Property Font As Font
            Get
                Return New Font(CoveredRuns())
            End Get
        End Property

        ''' <summary>The actions of the range's text: all its runs hold one, so a hyperlink set here covers the whole range.</summary>
        Public ReadOnly Property ActionSettings As ActionSettings
            Get
                Return New ActionSettings(AddressOf TextAction)
            End Get
        End Property

        Private Function TextAction(ByVal activation As PpMouseActivation) As ActionSetting
            Dim runs As TextFormat() = CoveredRuns()
            Dim setting As ActionSetting = runs(0).Action(activation)
            For Each r As TextFormat In runs.Skip(1)
                r.ShareAction(activation, setting)
            Next
            Return setting
        End Function

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(Covered.Select(Function(p) p.Format).ToArray())
            End Get
        End Property

        ''' <summary>Paragraphs Start to Start + Length - 1 of the range (all when Start is -1).</summary>
        Public Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            If Start < 0 Then Return New TextRange(pioFrame, pioFirst, pioCount)
            If Length < 0 Then Length = 1
            Dim available As Integer = Math.Max(0, Math.Min(pioCount, pioFrame.Paragraphs.Count - pioFirst) - (Start - 1))
            Return New TextRange(pioFrame, pioFirst + Start - 1, Math.Min(Length, available))
        End Function

        Public Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            ' Lines here returns the same ranges as Paragraphs. In PowerPoint, Lines gives the
            ' lines as the text is laid out, so a paragraph that wraps counts as several lines.
            Return Paragraphs(Start, Length)
        End Function

        ''' <summary>Words Start to Start + Length - 1 (of the first paragraph of the range), with the spaces that follow each.</summary>
        ''' <summary>The words of the range (with the spaces that follow each), as (paragraph, start, length).</summary>
        Private Function WordBounds() As List(Of Integer())
            Dim found As New List(Of Integer())
            Dim all = pioFrame.Paragraphs
            For i As Integer = pioFirst To Math.Min(all.Count, pioFirst + pioCount) - 1
                Dim t As String = all(i).Text
                Dim lo As Integer = If(pioStart >= 0, Math.Min(pioStart, t.Length), 0)
                Dim hi As Integer = If(pioStart >= 0, Math.Min(t.Length, pioStart + pioLength), t.Length)
                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(t.Substring(lo, hi - lo), "\S+\s*")
                While m.Success
                    found.Add({i, lo + m.Index, m.Length})
                    m = m.NextMatch()
                End While
            Next
            Return found
        End Function

        ''' <summary>Words Start to Start + Length - 1 of the range (all, counted by Count, when Start is -1).</summary>
        Public Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            Dim bounds = WordBounds()
            If Start < 0 Then Return New TextRange(pioFrame, pioFirst, pioCount) With {.pioUnits = bounds.Count, .pioStart = pioStart, .pioLength = pioLength}
            If Length < 0 Then Length = 1
            If Start > bounds.Count Then Return New TextRange(pioFrame, pioFirst, Covered(0).Text.Length, 0)
            Dim first = bounds(Start - 1)
            Dim last = bounds(Math.Min(bounds.Count, Start - 1 + Length) - 1)
            Dim en As Integer = If(last(0) = first(0), last(1) + last(2), pioFrame.Paragraphs(first(0)).Text.Length)
            Return New TextRange(pioFrame, first(0), first(1), en - first(1))
        End Function

        ''' <summary>Characters Start to Start + Length - 1 of the range (all, counted by Count, when Start is -1).</summary>
        Public Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            If Start < 0 Then Return New TextRange(pioFrame, pioFirst, pioCount) With {.pioUnits = Me.Length, .pioStart = pioStart, .pioLength = pioLength}
            If Length < 0 Then Length = 1
            Return New TextRange(pioFrame, pioFirst, Math.Max(0, pioStart) + Start - 1, Length)
        End Function

        Public Sub Delete()
            Text = ""
        End Sub

        Public Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
            Dim all = pioFrame.Paragraphs
            For i As Integer = pioFirst To Math.Min(all.Count, pioFirst + pioCount) - 1
                ' This stub ignores the After and WholeWords arguments. The search always begins
                ' at the first paragraph of the range and matches the text anywhere, even inside a
                ' word. In PowerPoint, Find starts after the character position given by After,
                ' and with WholeWords set to msoTrue it matches only whole words.
                Dim k As Integer = all(i).Text.IndexOf(FindWhat, If(MatchCase = MsoTriState.msoTrue, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
                If k >= 0 Then Return New TextRange(pioFrame, i, k, FindWhat.Length)
            Next
            Return Nothing
        End Function

        Public Sub [Select]()
            Dim p As Presentation = Shape.Ancestor(Of Presentation)()
            If p Is Nothing OrElse p.Windows.Count = 0 Then Return
            p.Windows(1).Selection.Unselect()
            p.Windows(1).Selection.pioText = Me
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Paragraphs(i)).GetEnumerator()
        End Function


        ''' <summary>The range without its leading and trailing spaces.</summary>
        Public ReadOnly Property TrimText As TextRange
            Get
                Dim t As String = Text
                Dim lead As Integer = t.Length - t.TrimStart().Length
                Dim len As Integer = t.Trim().Length
                If pioStart >= 0 Then Return New TextRange(pioFrame, pioFirst, pioStart + lead, len)
                If Count = 1 Then Return New TextRange(pioFrame, pioFirst, lead, len)
                Return Me
            End Get
        End Property

        Public Property LanguageID As MsoLanguageID
            Get
                Return Covered(0).Format.Get(Of MsoLanguageID)("LanguageID", MsoLanguageID.msoLanguageIDFrench)
            End Get
            Set(ByVal value As MsoLanguageID)
                For Each p In Covered
                    p.Format.Set("LanguageID", value)
                Next
            End Set
        End Property
    End Class

    ''' <summary>A character format over some paragraphs: read from the first, set on all.</summary>
    Public Class Font
        Private ReadOnly pioFormats As TextFormat()

        Friend Sub New(ByVal ParamArray formats As TextFormat())
            pioFormats = formats
        End Sub

        ''' <summary>The value of the runs; a tri-state that differs from run to run is mixed.</summary>
        Private Function [Get](Of T)(ByVal name As String, ByVal defaultValue As T) As T
            If pioFormats.Length = 0 Then Return defaultValue
            Dim first As T = pioFormats(0).Get(Of T)(name, defaultValue)
            If GetType(T) Is GetType(MsoTriState) AndAlso pioFormats.Any(Function(f) Not Equals(f.Get(Of T)(name, defaultValue), first)) Then
                Return CType(CObj(MsoTriState.msoTriStateMixed), T)
            End If
            Return first
        End Function

        Private Sub [Set](ByVal name As String, ByVal value As Object)
            For Each f In pioFormats
                f.Set(name, value)
            Next
        End Sub

        Public Property Name As String
            Get
                Return [Get](Of String)("Font.Name", "Calibri")
            End Get
            Set(ByVal value As String)
                [Set]("Font.Name", value)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return [Get](Of Single)("Font.Size", 18)
            End Get
            Set(ByVal value As Single)
                [Set]("Font.Size", value)
            End Set
        End Property

        Public Property Bold As MsoTriState
            Get
                Return [Get](Of MsoTriState)("Font.Bold", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                [Set]("Font.Bold", value)
            End Set
        End Property

        Public Property Italic As MsoTriState
            Get
                Return [Get](Of MsoTriState)("Font.Italic", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                [Set]("Font.Italic", value)
            End Set
        End Property

        Public Property Underline As MsoTriState
            Get
                Return [Get](Of MsoTriState)("Font.Underline", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                [Set]("Font.Underline", value)
            End Set
        End Property

        Public Property Shadow As MsoTriState
            Get
                Return [Get](Of MsoTriState)("Font.Shadow", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                [Set]("Font.Shadow", value)
            End Set
        End Property

        Public Property Emboss As MsoTriState
            Get
                Return [Get](Of MsoTriState)("Font.Emboss", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                [Set]("Font.Emboss", value)
            End Set
        End Property

        Public ReadOnly Property Color As ColorFormat
            Get
                Return New ColorFormat(pioFormats(0), "Font.Color", pioFormats)
            End Get
        End Property
    End Class

    Public Class ParagraphFormat
        Private ReadOnly pioFormats As TextFormat()

        Friend Sub New(ByVal ParamArray formats As TextFormat())
            pioFormats = formats
        End Sub

        Friend Function [Get](Of T)(ByVal name As String, ByVal defaultValue As T) As T
            If pioFormats.Length = 0 Then Return defaultValue
            Return pioFormats(0).Get(Of T)(name, defaultValue)
        End Function

        Friend Sub [Set](ByVal name As String, ByVal value As Object)
            For Each f In pioFormats
                f.Set(name, value)
            Next
        End Sub

        Public Property Alignment As PpParagraphAlignment
            Get
                Return [Get](Of PpParagraphAlignment)("Paragraph.Alignment", PpParagraphAlignment.ppAlignLeft)
            End Get
            Set(ByVal value As PpParagraphAlignment)
                [Set]("Paragraph.Alignment", value)
            End Set
        End Property

        Public Property SpaceBefore As Single
            Get
                Return [Get](Of Single)("Paragraph.SpaceBefore", 0)
            End Get
            Set(ByVal value As Single)
                [Set]("Paragraph.SpaceBefore", value)
            End Set
        End Property

        Public Property SpaceAfter As Single
            Get
                Return [Get](Of Single)("Paragraph.SpaceAfter", 0)
            End Get
            Set(ByVal value As Single)
                [Set]("Paragraph.SpaceAfter", value)
            End Set
        End Property

        Public Property SpaceWithin As Single
            Get
                Return [Get](Of Single)("Paragraph.SpaceWithin", 1)
            End Get
            Set(ByVal value As Single)
                [Set]("Paragraph.SpaceWithin", value)
            End Set
        End Property

        Public ReadOnly Property Bullet As BulletFormat
            Get
                Return New BulletFormat(Me)
            End Get
        End Property

        Friend ReadOnly Property BulletFont As Font
            Get
                Return New Font(pioFormats.Select(Function(f) f.Bullet).ToArray())
            End Get
        End Property
    End Class

    Public Class BulletFormat
        Private ReadOnly pioFormat As ParagraphFormat

        Friend Sub New(ByVal f As ParagraphFormat)
            pioFormat = f
        End Sub

        Public Property Visible As MsoTriState
            Get
                Return pioFormat.Get(Of MsoTriState)("Bullet.Visible", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                pioFormat.Set("Bullet.Visible", value)
            End Set
        End Property

        Public Property Type As PpBulletType
            Get
                Return pioFormat.Get(Of PpBulletType)("Bullet.Type", If(Visible = MsoTriState.msoTrue, PpBulletType.ppBulletUnnumbered, PpBulletType.ppBulletNone))
            End Get
            Set(ByVal value As PpBulletType)
                pioFormat.Set("Bullet.Type", value)
                pioFormat.Set("Bullet.Visible", If(value = PpBulletType.ppBulletNone, MsoTriState.msoFalse, MsoTriState.msoTrue))
            End Set
        End Property

        Public Property Style As PpNumberedBulletStyle
            Get
                Return pioFormat.Get(Of PpNumberedBulletStyle)("Bullet.Style", PpNumberedBulletStyle.ppBulletArabicPeriod)
            End Get
            Set(ByVal value As PpNumberedBulletStyle)
                pioFormat.Set("Bullet.Style", value)
            End Set
        End Property

        Public Property Character As Integer
            Get
                Return pioFormat.Get(Of Integer)("Bullet.Character", 8226)
            End Get
            Set(ByVal value As Integer)
                pioFormat.Set("Bullet.Character", value)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return pioFormat.BulletFont
            End Get
        End Property
    End Class

    ''' <summary>A colour held in a format under a name (RGB, theme colour, scheme colour).</summary>
    Public Class ColorFormat
        Private ReadOnly pioFormat As TextFormat
        Private ReadOnly pioName As String
        Private ReadOnly pioAll As TextFormat()

        Friend Sub New(ByVal format As TextFormat, ByVal name As String, Optional ByVal all As TextFormat() = Nothing)
            pioFormat = format
            pioName = name
            pioAll = If(all, {format})
        End Sub

        Private Sub [Set](ByVal name As String, ByVal value As Object)
            For Each f In pioAll
                f.Set(pioName & "." & name, value)
            Next
        End Sub

        ''' <summary>The colour; one that differs from run to run reads as mixed (&amp;H80000000).</summary>
        Public Property RGB As Integer
            Get
                Dim first As Integer = pioFormat.Get(Of Integer)(pioName & ".RGB", 0)
                If pioAll.Any(Function(f) f.Get(Of Integer)(pioName & ".RGB", 0) <> first) Then Return &H80000000
                Return first
            End Get
            Set(ByVal value As Integer)
                [Set]("RGB", value)
                [Set]("Type", MsoColorType.msoColorTypeRGB)
            End Set
        End Property

        Public Property ObjectThemeColor As MsoThemeColorIndex
            Get
                Return pioFormat.Get(Of MsoThemeColorIndex)(pioName & ".ObjectThemeColor", MsoThemeColorIndex.msoNotThemeColor)
            End Get
            Set(ByVal value As MsoThemeColorIndex)
                [Set]("ObjectThemeColor", value)
                [Set]("Type", MsoColorType.msoColorTypeScheme)
            End Set
        End Property

        Public ReadOnly Property Type As MsoColorType
            Get
                Return pioFormat.Get(Of MsoColorType)(pioName & ".Type", MsoColorType.msoColorTypeRGB)
            End Get
        End Property

        Public Property Brightness As Single
            Get
                Return pioFormat.Get(Of Single)(pioName & ".Brightness", 0)
            End Get
            Set(ByVal value As Single)
                [Set]("Brightness", value)
            End Set
        End Property

        Public Property TintAndShade As Single
            Get
                Return pioFormat.Get(Of Single)(pioName & ".TintAndShade", 0)
            End Get
            Set(ByVal value As Single)
                [Set]("TintAndShade", value)
            End Set
        End Property
    End Class

    ''' <summary>The ruler of a text: its five indent levels and its tab stops.</summary>
    Public Class Ruler
        Inherits Node

        Public ReadOnly Property Levels As RulerLevels
            Get
                Return New RulerLevels(Me)
            End Get
        End Property

        Public ReadOnly Property TabStops As TabStops
            Get
                Return New TabStops(Me)
            End Get
        End Property
    End Class

    Public Class RulerLevels
        Private ReadOnly pioRuler As Ruler

        Friend Sub New(ByVal r As Ruler)
            pioRuler = r
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As RulerLevel
            Get
                While pioRuler.Children("Levels").Count < 5
                    pioRuler.AddChild(Of RulerLevel)("Levels")
                End While
                Return CType(pioRuler.Children("Levels")(Index - 1), RulerLevel)
            End Get
        End Property
    End Class

    Public Class RulerLevel
        Inherits Node

        Public Property FirstMargin As Single
            Get
                Return GetValue(Of Single)("FirstMargin", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("FirstMargin", value)
            End Set
        End Property

        Public Property LeftMargin As Single
            Get
                Return GetValue(Of Single)("LeftMargin", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("LeftMargin", value)
            End Set
        End Property
    End Class

    Public Class TabStops
        Private ReadOnly pioRuler As Ruler

        Friend Sub New(ByVal r As Ruler)
            pioRuler = r
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioRuler.Children("TabStops").Count
            End Get
        End Property

        Public Function Add(ByVal Type As PpTabStopType, ByVal Position As Single) As TabStop
            Dim t As TabStop = pioRuler.AddChild(Of TabStop)("TabStops")
            t.Type = Type
            t.Position = Position
            Return t
        End Function
    End Class

    Public Class TabStop
        Inherits Node

        Public Property Type As PpTabStopType
            Get
                Return GetValue(Of PpTabStopType)("Type", PpTabStopType.ppTabStopLeft)
            End Get
            Set(ByVal value As PpTabStopType)
                SetValue("Type", value)
            End Set
        End Property

        Public Property Position As Single
            Get
                Return GetValue(Of Single)("Position", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("Position", value)
            End Set
        End Property
    End Class

End Namespace
