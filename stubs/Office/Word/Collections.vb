' Stand-in for Word's object model (Microsoft.Office.Interop.Word): a document's revisions,
' comments, inline pictures, content controls, tables of contents and the like, and the
' formats (borders, shading, colours, pictures) they carry, held in memory.

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>A collection as Word's are: Count, and items from 1.</summary>
    Public Class StandInCollection(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>
        ''' An index below 1 or above Count throws ArgumentOutOfRangeException here, unlike Word,
        ''' whose collections raise a COMException for a member that does not exist.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The borders of a paragraph, a cell or a row, by WdBorderType.</summary>
    Public Class Borders
        Private ReadOnly pioValues As PropertyBag
        Friend Sub New(ByVal values As PropertyBag)
            pioValues = values
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As WdBorderType) As Border
            Get
                Return New Border(pioValues, "Border" & CInt(Index))
            End Get
        End Property
        Public Property OutsideColor As WdColor
            Get
                Return Item(WdBorderType.wdBorderTop).Color
            End Get
            Set(value As WdColor)
                For Each index As WdBorderType In {WdBorderType.wdBorderTop, WdBorderType.wdBorderLeft, WdBorderType.wdBorderBottom, WdBorderType.wdBorderRight}
                    Item(index).Color = value
                Next
            End Set
        End Property
        Public Property Enable As Integer
            Get
                Return If(Item(WdBorderType.wdBorderTop).Visible, -1, 0)
            End Get
            Set(value As Integer)
                For Each index As WdBorderType In {WdBorderType.wdBorderTop, WdBorderType.wdBorderLeft, WdBorderType.wdBorderBottom, WdBorderType.wdBorderRight}
                    Item(index).LineStyle = If(value <> 0, WdLineStyle.wdLineStyleSingle, WdLineStyle.wdLineStyleNone)
                Next
            End Set
        End Property
    End Class

    Public Class Border
        Private ReadOnly pioValues As PropertyBag
        Private ReadOnly pioKey As String
        Friend Sub New(ByVal values As PropertyBag, ByVal key As String)
            pioValues = values
            pioKey = key
        End Sub
        Public Property LineStyle As WdLineStyle
            Get
                Return pioValues.GetValue(pioKey & "LineStyle", WdLineStyle.wdLineStyleNone)
            End Get
            Set(value As WdLineStyle)
                pioValues(pioKey & "LineStyle") = value
            End Set
        End Property
        Public Property LineWidth As WdLineWidth
            Get
                Return pioValues.GetValue(pioKey & "LineWidth", WdLineWidth.wdLineWidth050pt)
            End Get
            Set(value As WdLineWidth)
                pioValues(pioKey & "LineWidth") = value
            End Set
        End Property
        Public Property Color As WdColor
            Get
                Return pioValues.GetValue(pioKey & "Color", WdColor.wdColorAutomatic)
            End Get
            Set(value As WdColor)
                pioValues(pioKey & "Color") = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return LineStyle <> WdLineStyle.wdLineStyleNone
            End Get
            Set(value As Boolean)
                LineStyle = If(value, WdLineStyle.wdLineStyleSingle, WdLineStyle.wdLineStyleNone)
            End Set
        End Property
    End Class

    Public Class Shading
        Private ReadOnly pioValues As PropertyBag
        Friend Sub New(ByVal values As PropertyBag)
            pioValues = values
        End Sub
        Public Property BackgroundPatternColorIndex As Integer
            Get
                Return pioValues.GetValue("BackgroundPatternColorIndex", 0)
            End Get
            Set(value As Integer)
                pioValues("BackgroundPatternColorIndex") = value
            End Set
        End Property
        Public Property BackgroundPatternColor As WdColor
            Get
                Return pioValues.GetValue("BackgroundPatternColor", WdColor.wdColorAutomatic)
            End Get
            Set(value As WdColor)
                pioValues("BackgroundPatternColor") = value
            End Set
        End Property
        Public Property ForegroundPatternColor As WdColor
            Get
                Return pioValues.GetValue("ForegroundPatternColor", WdColor.wdColorAutomatic)
            End Get
            Set(value As WdColor)
                pioValues("ForegroundPatternColor") = value
            End Set
        End Property
    End Class

    ''' <summary>A colour given by RGB or by the theme (a font's TextColor).</summary>
    Public Class ColorFormat
        Private ReadOnly pioValues As PropertyBag
        Private ReadOnly pioKey As String
        Friend Sub New(ByVal values As PropertyBag, ByVal key As String)
            pioValues = values
            pioKey = key
        End Sub
        Public Property RGB As Integer
            Get
                Return pioValues.GetValue(pioKey & "RGB", 0)
            End Get
            Set(value As Integer)
                pioValues(pioKey & "RGB") = value
                pioValues(pioKey & "Type") = 1
            End Set
        End Property
        Public Property ObjectThemeColor As WdThemeColorIndex
            Get
                Return pioValues.GetValue(pioKey & "ObjectThemeColor", WdThemeColorIndex.wdNotThemeColor)
            End Get
            Set(value As WdThemeColorIndex)
                pioValues(pioKey & "ObjectThemeColor") = value
                pioValues(pioKey & "Type") = 2
            End Set
        End Property
        ''' <summary>MsoColorType: 1 RGB, 2 scheme (theme).</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return pioValues.GetValue(pioKey & "Type", 1)
            End Get
        End Property
    End Class

    Public Class Cells
        Inherits StandInCollection(Of Cell)
        Friend Sub New(ByVal cells As List(Of Cell))
            List.AddRange(cells)
        End Sub
        Public Property VerticalAlignment As WdCellVerticalAlignment
            Get
                Return List(0).VerticalAlignment
            End Get
            Set(value As WdCellVerticalAlignment)
                For Each cell As Cell In List
                    cell.VerticalAlignment = value
                Next
            End Set
        End Property
    End Class

    ''' <summary>A picture in the text.</summary>
    Public Class InlineShape
        Inherits StandInObject
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Shadow As New ShadowFormat
        Public Property Field As Field
        Public Property Width As Single
            Get
                Return GetValue("Width", 100.0F)
            End Get
            Set(value As Single)
                SetValue("Width", value)
            End Set
        End Property
        Public Property Height As Single
            Get
                Return GetValue("Height", 100.0F)
            End Get
            Set(value As Single)
                SetValue("Height", value)
            End Set
        End Property
    End Class

    Public Class InlineShapes
        Inherits StandInCollection(Of InlineShape)
    End Class

    Public Class PictureFormat
        Inherits StandInObject
        Public Property Brightness As Single
            Get
                Return GetValue("Brightness", 0.5F)
            End Get
            Set(value As Single)
                SetValue("Brightness", value)
            End Set
        End Property
        Public Property Contrast As Single
            Get
                Return GetValue("Contrast", 0.5F)
            End Get
            Set(value As Single)
                SetValue("Contrast", value)
            End Set
        End Property
        ''' <summary>MsoPictureColorType (1 automatic, 2 grayscale…).</summary>
        Public Property ColorType As Integer
            Get
                Return GetValue("ColorType", 1)
            End Get
            Set(value As Integer)
                SetValue("ColorType", value)
            End Set
        End Property
        Public ReadOnly Property Crop As New Crop
        Public Property CropTop As Single
        Public Property CropBottom As Single
        Public Property CropLeft As Single
        Public Property CropRight As Single
    End Class

    Public Class Crop
        Public Property PictureWidth As Single = 100
        Public Property PictureHeight As Single = 100
    End Class

    Public Class LineFormat
        Inherits StandInObject
        ''' <summary>MsoTriState.</summary>
        Public Property Visible As Integer
            Get
                Return GetValue("Visible", 0)
            End Get
            Set(value As Integer)
                SetValue("Visible", value)
            End Set
        End Property
        Public Property Transparency As Single
            Get
                Return GetValue("Transparency", 0.0F)
            End Get
            Set(value As Single)
                SetValue("Transparency", value)
            End Set
        End Property
        Public Property Weight As Single
            Get
                Return GetValue("Weight", 0.75F)
            End Get
            Set(value As Single)
                SetValue("Weight", value)
            End Set
        End Property
        ''' <summary>MsoLineDashStyle.</summary>
        Public Property DashStyle As Integer
            Get
                Return GetValue("DashStyle", 1)
            End Get
            Set(value As Integer)
                SetValue("DashStyle", value)
            End Set
        End Property
        ''' <summary>MsoLineStyle.</summary>
        Public Property Style As Integer
            Get
                Return GetValue("Style", 1)
            End Get
            Set(value As Integer)
                SetValue("Style", value)
            End Set
        End Property
    End Class

    Public Class WrapFormat
        Inherits StandInObject
        Public Property DistanceRight As Single
            Get
                Return GetValue("DistanceRight", 0.0F)
            End Get
            Set(value As Single)
                SetValue("DistanceRight", value)
            End Set
        End Property
        Public Property Type As Integer
            Get
                Return GetValue("Type", 0)
            End Get
            Set(value As Integer)
                SetValue("Type", value)
            End Set
        End Property
    End Class

    ''' <summary>A shadow (of a shape, a picture or a font's text).</summary>
    Public Class ShadowFormat
        Private ReadOnly pioValues As PropertyBag
        Private ReadOnly pioKey As String
        Public Sub New()
            Me.New(New PropertyBag, "")
        End Sub
        Friend Sub New(ByVal values As PropertyBag, ByVal key As String)
            pioValues = values
            pioKey = key
        End Sub
        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(pioValues, pioKey & "ForeColor")
            End Get
        End Property
        ''' <summary>MsoShadowStyle.</summary>
        Public Property Style As Integer
            Get
                Return pioValues.GetValue(pioKey & "Style", 0)
            End Get
            Set(value As Integer)
                pioValues(pioKey & "Style") = value
            End Set
        End Property
        ''' <summary>MsoTriState.</summary>
        Public Property Visible As Integer
            Get
                Return pioValues.GetValue(pioKey & "Visible", 0)
            End Get
            Set(value As Integer)
                pioValues(pioKey & "Visible") = value
            End Set
        End Property
        Public Property OffsetX As Single
            Get
                Return pioValues.GetValue(pioKey & "OffsetX", 0.0F)
            End Get
            Set(value As Single)
                pioValues(pioKey & "OffsetX") = value
            End Set
        End Property
        Public Property OffsetY As Single
            Get
                Return pioValues.GetValue(pioKey & "OffsetY", 0.0F)
            End Get
            Set(value As Single)
                pioValues(pioKey & "OffsetY") = value
            End Set
        End Property
        Public Property Transparency As Single
            Get
                Return pioValues.GetValue(pioKey & "Transparency", 0.0F)
            End Get
            Set(value As Single)
                pioValues(pioKey & "Transparency") = value
            End Set
        End Property
        Public Property Blur As Single
            Get
                Return pioValues.GetValue(pioKey & "Blur", 0.0F)
            End Get
            Set(value As Single)
                pioValues(pioKey & "Blur") = value
            End Set
        End Property
        Public Property Size As Single
            Get
                Return pioValues.GetValue(pioKey & "Size", 100.0F)
            End Get
            Set(value As Single)
                pioValues(pioKey & "Size") = value
            End Set
        End Property
        ''' <summary>MsoTriState.</summary>
        Public Property RotateWithShape As Integer
            Get
                Return pioValues.GetValue(pioKey & "RotateWithShape", 0)
            End Get
            Set(value As Integer)
                pioValues(pioKey & "RotateWithShape") = value
            End Set
        End Property
    End Class

    Public Class ContentControl
        Inherits StandInObject
        Public Property Type As WdContentControlType
            Get
                Return GetValue("Type", WdContentControlType.wdContentControlRichText)
            End Get
            Set(value As WdContentControlType)
                SetValue("Type", value)
            End Set
        End Property
        Public Property Title As String
            Get
                Return GetValue("Title", "")
            End Get
            Set(value As String)
                SetValue("Title", value)
            End Set
        End Property
        Public ReadOnly Property Range As New TextOnlyRange
        ''' <summary>Where the control stands in the body (-1: nowhere, as in a header).</summary>
        Friend pioStart As Integer = -1
        Friend pioEnd As Integer = -1
    End Class

    ''' <summary>The document's content controls, or those standing in a range of its body.</summary>
    Public Class ContentControls
        Inherits StandInCollection(Of ContentControl)
        Private ReadOnly pioAll As ContentControls
        Private ReadOnly pioWithin As Range

        Public Sub New()
        End Sub

        Friend Sub New(ByVal all As ContentControls, ByVal within As Range)
            pioAll = all
            pioWithin = within
            List.AddRange(all.List.Where(Function(c) c.pioStart >= within.Start AndAlso c.pioEnd <= within.End))
        End Sub

        ''' <summary>
        ''' When neither Range nor a range to filter by is given, the control gets no position (-1)
        ''' in this stub, unlike Word, which places it at the selection.
        ''' </summary>
        Public Function Add(Optional ByVal Type As WdContentControlType = WdContentControlType.wdContentControlRichText, Optional ByRef Range As Object = Nothing) As ContentControl
            Dim control As New ContentControl With {.Type = Type}
            Dim at As Range = If(TryCast(Range, Range), pioWithin)
            If at IsNot Nothing Then
                control.pioStart = at.Start
                control.pioEnd = at.End
            End If
            List.Add(control)
            If pioAll IsNot Nothing Then pioAll.List.Add(control)
            Return control
        End Function
    End Class

    ''' <summary>A master document's subdocuments: the files inserted.</summary>
    Public Class Subdocuments
        Inherits StandInCollection(Of String)
        ''' <summary>
        ''' Only the name is recorded. The file is neither read nor checked for existence, unlike
        ''' Word, which inserts its content as a subdocument and raises an error for a missing file.
        ''' </summary>
        Public Sub AddFromFile(ByRef Name As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing,
                               Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing)
            List.Add(CStr(Name))
        End Sub
    End Class

    ''' <summary>A tracked change: its author, date and text.</summary>
    Public Class Revision
        Public Property Author As String = ""
        Public Property [Date] As DateTime = DateTime.Now
        Public Property Type As Integer = 1
        Public Property Range As Range
    End Class

    Public Class Revisions
        Inherits StandInCollection(Of Revision)
    End Class

    Public Class Comment
        Public Property Author As String = ""
        Public ReadOnly Property Range As New TextOnlyRange
        Public Property Scope As Range
    End Class

    Public Class Comments
        Inherits StandInCollection(Of Comment)
        Public Function Add(ByVal Range As Range, Optional ByRef Text As Object = Nothing) As Comment
            Dim comment As New Comment With {.Scope = Range}
            If Given(Text) Then comment.Range.Text = CStr(Text)
            List.Add(comment)
            Return comment
        End Function
    End Class

    Public Class TableOfContents
        ''' <summary>
        ''' The body is empty here, unlike Word, where Update rebuilds the table's entries from the
        ''' document's headings.
        ''' </summary>
        Public Sub Update()
        End Sub
        Public Property Range As Range
    End Class

    Public Class TablesOfContents
        Inherits StandInCollection(Of TableOfContents)
        ''' <summary>
        ''' The heading options are ignored and no text is inserted into the document, unlike Word,
        ''' which writes the table of contents' entries at Range.
        ''' </summary>
        Public Function Add(ByVal Range As Range, Optional ByRef UseHeadingStyles As Object = Nothing, Optional ByRef UpperHeadingLevel As Object = Nothing, Optional ByRef LowerHeadingLevel As Object = Nothing) As TableOfContents
            Dim toc As New TableOfContents With {.Range = Range}
            List.Add(toc)
            Return toc
        End Function
    End Class

    Public Class Index
        Public Property Range As Range
    End Class

    Public Class Indexes
        Inherits StandInCollection(Of Index)
        Public Property Format As WdIndexFormat = WdIndexFormat.wdIndexTemplate
        ''' <summary>
        ''' The options are ignored and no entries are written into the document, unlike Word, which
        ''' inserts the index at Range.
        ''' </summary>
        Public Function Add(ByVal Range As Range, Optional ByRef HeadingSeparator As Object = Nothing, Optional ByRef RightAlignPageNumbers As Object = Nothing, Optional ByRef Type As Object = Nothing, Optional ByRef NumberOfColumns As Object = Nothing) As Index
            Dim index As New Index With {.Range = Range}
            List.Add(index)
            Return index
        End Function
    End Class

    Public Class Footnote
        Public ReadOnly Property Range As New TextOnlyRange
    End Class

    Public Class Footnotes
        Inherits StandInCollection(Of Footnote)
        Public Property NumberStyle As WdNoteNumberStyle = WdNoteNumberStyle.wdNoteNumberStyleArabic
        ''' <summary>
        ''' Range and Reference are ignored, so no reference mark goes into the document's text,
        ''' unlike Word, which inserts one at Range.
        ''' </summary>
        Public Function Add(ByVal Range As Range, Optional ByRef Reference As Object = Nothing, Optional ByRef Text As Object = Nothing) As Footnote
            Dim note As New Footnote
            If Given(Text) Then note.Range.Text = CStr(Text)
            List.Add(note)
            Return note
        End Function
    End Class

    ''' <summary>A file in Word's list of recent files (each document opened); Delete takes it off the list.</summary>
    Public Class RecentFile
        Friend Owner As RecentFiles
        Public Property Name As String = ""
        Public Property Path As String = ""
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class RecentFiles
        Inherits StandInCollection(Of RecentFile)
    End Class

    Public Class PageNumbers
        Inherits StandInCollection(Of Object)
        ''' <summary>
        ''' Returns a bare Object and puts no page-number field in any header or footer, unlike
        ''' Word, which returns a PageNumber. Both arguments are ignored.
        ''' </summary>
        Public Function Add(Optional ByRef PageNumberAlignment As Object = Nothing, Optional ByRef FirstPage As Object = Nothing) As Object
            Dim number As New Object
            List.Add(number)
            Return number
        End Function
    End Class

End Namespace
