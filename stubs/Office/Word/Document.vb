' Stand-in for Word's object model (Microsoft.Office.Interop.Word): a document held in memory as
' paragraphs (text and format), with its bookmarks, tables, shapes, sections, revisions and properties.
' SaveAs writes that state as XML to the file, and Open reads it back.
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>Word's document (the interop's _Document); Document is the class created.</summary>
    Public Class _Document
        Inherits StandInObject

        Private ReadOnly pioApplication As Application
        Private pioFullName As String
        Private Shared pioNewCount As Integer
        Friend ReadOnly ParagraphList As New List(Of Paragraph)
        Friend ReadOnly BookmarkList As New List(Of Bookmark)
        Friend ReadOnly TableList As New List(Of Table)
        Friend ReadOnly ShapeList As New List(Of Shape)
        Friend ReadOnly SectionList As New List(Of Section)

        Friend Sub New(ByVal application As Application, ByVal fullName As String)
            pioApplication = application
            pioFullName = fullName
            If fullName Is Nothing Then
                pioNewCount += 1
                pioName = "Document" & pioNewCount
            End If
            ParagraphList.Add(New Paragraph(DirectCast(Me, Document)))
            SectionList.Add(New Section(DirectCast(Me, Document)))
            ActiveWindow = New Window(DirectCast(Me, Document))
            Styles = New Styles(DirectCast(Me, Document))
            Saved = True
        End Sub

        Private pioName As String

        Public ReadOnly Property Application As Application
            Get
                Return pioApplication
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                If pioFullName Is Nothing Then Return pioName
                Return IO.Path.GetFileName(pioFullName)
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                If pioFullName Is Nothing Then Return pioName
                Return pioFullName
            End Get
        End Property

        ''' <summary>The folder of the file, "" for a document never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                If pioFullName Is Nothing Then Return ""
                Return IO.Path.GetDirectoryName(pioFullName)
            End Get
        End Property

        Public Property Saved As Boolean
        Public ReadOnly Property ActiveWindow As Window
        Public ReadOnly Property Styles As Styles
        Public Property AttachedTemplate As Object = New Template("Normal.dotm")
        Public ReadOnly Property MailMerge As New MailMerge
        Public ReadOnly Property Envelope As New Envelope
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property BuiltInDocumentProperties As Object = New DocumentProperties
        Public ReadOnly Property Fields As New Fields
        Public ReadOnly Property Revisions As New Revisions
        Public ReadOnly Property Comments As New Comments
        Public ReadOnly Property InlineShapes As New InlineShapes
        Public ReadOnly Property ContentControls As New ContentControls
        Public ReadOnly Property TablesOfContents As New TablesOfContents
        Public ReadOnly Property Indexes As New Indexes
        Public ReadOnly Property Footnotes As New Footnotes
        Public ReadOnly Property Signatures As New StandInCollection(Of Object)
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
            Get
                Return pioApplication.CommandBars
            End Get
        End Property
        Public ReadOnly Property DocumentTheme As New Microsoft.Office.Core.OfficeTheme
        Public Property Final As Boolean
        Public Property SpellingChecked As Boolean
        Public ReadOnly Property HasPassword As Boolean
        Public ReadOnly Property Type As WdDocumentType
            Get
                If Name.ToLower().EndsWith(".dotx") OrElse Name.ToLower().EndsWith(".dotm") OrElse Name.ToLower().EndsWith(".dot") Then Return WdDocumentType.wdTypeTemplate
                Return WdDocumentType.wdTypeDocument
            End Get
        End Property
        ''' <summary>Undoes the last text changes (Times of them, one when left out): their paragraphs and bookmarks come back.</summary>
        Public Function Undo(Optional ByRef Times As Object = Nothing) As Boolean
            ' Only edits made through ReplaceText are recorded, so formatting, tables, shapes,
            ' sections and properties are never undone here, unlike Word, whose Undo reverses
            ' those actions too.
            Dim count As Integer = If(Given(Times), CInt(Times), 1)
            If UndoList.Count = 0 OrElse count < 1 Then Return False
            For i As Integer = 1 To Math.Min(count, UndoList.Count)
                Dim last As TextState = UndoList(UndoList.Count - 1)
                UndoList.RemoveAt(UndoList.Count - 1)
                ParagraphList.Clear()
                For Each pair As KeyValuePair(Of Paragraph, String) In last.Paragraphs
                    pair.Key.pioText = pair.Value
                    ParagraphList.Add(pair.Key)
                Next
                For Each pair As KeyValuePair(Of Bookmark, Integer()) In last.Bookmarks
                    pair.Key.pioStart = pair.Value(0)
                    pair.Key.pioEnd = pair.Value(1)
                Next
            Next
            Saved = False
            Return True
        End Function
        Public Sub UndoClear()
            UndoList.Clear()
        End Sub
        ''' <summary>
        ''' The body is empty, so the selection does not change, unlike Word, which selects the
        ''' ranges the user may edit.
        ''' </summary>
        Public Sub SelectAllEditableRanges(Optional ByRef EditorID As Object = Nothing)
        End Sub
        Public Sub ApplyDocumentTheme(ByVal FileName As String)
            DocumentTheme.ThemeColorScheme.Load(FileName)
            DocumentTheme.ThemeFontScheme.Load(FileName)
            Saved = False
        End Sub
        Public ReadOnly Property Bibliography As New Bibliography

        Public Property ShowSpellingErrors As Boolean
            Get
                Return GetValue("ShowSpellingErrors", True)
            End Get
            Set(value As Boolean)
                SetValue("ShowSpellingErrors", value)
            End Set
        End Property

        Public Property ShowGrammaticalErrors As Boolean
            Get
                Return GetValue("ShowGrammaticalErrors", True)
            End Get
            Set(value As Boolean)
                SetValue("ShowGrammaticalErrors", value)
            End Set
        End Property

        Public Property TrackRevisions As Boolean
            Get
                Return GetValue("TrackRevisions", False)
            End Get
            Set(value As Boolean)
                SetValue("TrackRevisions", value)
                Saved = False
            End Set
        End Property

        Public ReadOnly Property ProtectionType As WdProtectionType
            Get
                Return GetValue("ProtectionType", WdProtectionType.wdNoProtection)
            End Get
        End Property

        ''' <summary>
        ''' Password and the other options are ignored and HasPassword stays False, unlike Word,
        ''' which stores the password.
        ''' </summary>
        Public Sub Protect(ByVal Type As WdProtectionType, Optional ByRef NoReset As Object = Nothing, Optional ByRef Password As Object = Nothing, Optional ByRef UseIRM As Object = Nothing, Optional ByRef EnforceStyleLock As Object = Nothing)
            SetValue("ProtectionType", Type)
            Saved = False
        End Sub

        ''' <summary>
        ''' Protection is cleared whatever Password is given, unlike Word, which raises an error
        ''' when a password-protected document is unprotected with a wrong password.
        ''' </summary>
        Public Sub Unprotect(Optional ByRef Password As Object = Nothing)
            SetValue("ProtectionType", WdProtectionType.wdNoProtection)
        End Sub

#Region "Text"
        ''' <summary>The paragraphs (with their text) and bookmark positions before a text change, for Undo.</summary>
        Friend Class TextState
            Public Paragraphs As List(Of KeyValuePair(Of Paragraph, String))
            Public Bookmarks As List(Of KeyValuePair(Of Bookmark, Integer()))
        End Class
        Friend ReadOnly UndoList As New List(Of TextState)

        ''' <summary>The document's text: each paragraph's text ended by a carriage return.</summary>
        Friend ReadOnly Property Text As String
            Get
                Return String.Concat(ParagraphList.Select(Function(p) p.pioText & vbCr))
            End Get
        End Property

        ''' <summary>The start offset of a paragraph.</summary>
        Friend Function StartOf(ByVal paragraph As Paragraph) As Integer
            Dim start As Integer = 0
            For Each p As Paragraph In ParagraphList
                If p Is paragraph Then Return start
                start += p.pioText.Length + 1
            Next
            Return -1
        End Function

        ''' <summary>The paragraphs that a range [start, end) touches (at least the one holding start).</summary>
        Friend Function ParagraphsIn(ByVal start As Integer, ByVal [end] As Integer) As List(Of Paragraph)
            Dim result As New List(Of Paragraph)
            Dim offset As Integer = 0
            For Each p As Paragraph In ParagraphList
                Dim pEnd As Integer = offset + p.pioText.Length + 1
                If (pEnd > start AndAlso offset < [end]) OrElse (start = [end] AndAlso start >= offset AndAlso start < pEnd) Then result.Add(p)
                offset = pEnd
            Next
            If result.Count = 0 Then result.Add(ParagraphList.Last())
            Return result
        End Function

        ''' <summary>Replaces [start, end) with text; new paragraphs take the format of the one they split.</summary>
        Friend Sub ReplaceText(ByVal start As Integer, ByVal [end] As Integer, ByVal newText As String)
            UndoList.Add(New TextState With {.Paragraphs = ParagraphList.Select(Function(p) New KeyValuePair(Of Paragraph, String)(p, p.pioText)).ToList(),
                                             .Bookmarks = BookmarkList.Select(Function(b) New KeyValuePair(Of Bookmark, Integer())(b, {b.pioStart, b.pioEnd})).ToList()})
            Dim full As String = Text
            start = Math.Max(0, Math.Min(start, full.Length - 1))
            [end] = Math.Max(start, Math.Min([end], full.Length - 1))
            Dim first As Paragraph = ParagraphsIn(start, start)(0)
            Dim firstIndex As Integer = ParagraphList.IndexOf(first)
            Dim lastIndex As Integer = ParagraphList.IndexOf(ParagraphsIn([end], [end])(0))
            Dim blockStart As Integer = StartOf(first)
            Dim last As Paragraph = ParagraphList(lastIndex)
            Dim blockEnd As Integer = StartOf(last) + last.pioText.Length
            Dim block As String = full.Substring(blockStart, start - blockStart) & newText.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr) & full.Substring([end], blockEnd - [end])
            Dim pieces As String() = block.Split(ChrW(13))
            ParagraphList.RemoveRange(firstIndex, lastIndex - firstIndex + 1)
            For i As Integer = 0 To pieces.Length - 1
                Dim p As Paragraph = If(i = 0, first, first.CopyFormat())
                p.pioText = pieces(i)
                ParagraphList.Insert(firstIndex + i, p)
            Next
            ' Bookmarks after the change move with the text.
            Dim delta As Integer = newText.Length - ([end] - start)
            For Each bookmark As Bookmark In BookmarkList
                If bookmark.pioStart >= [end] AndAlso delta <> 0 Then bookmark.pioStart += delta
                If bookmark.pioEnd >= [end] AndAlso delta <> 0 Then bookmark.pioEnd += delta
            Next
            Saved = False
        End Sub
#End Region

        Public ReadOnly Property Content As Range
            Get
                Return New Range(DirectCast(Me, Document), 0, Text.Length)
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Dim length As Integer = Text.Length
            Return New Range(DirectCast(Me, Document), If(Given(Start), CInt(Start), 0), If(Given([End]), Math.Min(CInt([End]), length), length))
        End Function

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(ParagraphList)
            End Get
        End Property

        Public ReadOnly Property Words As Words
            Get
                Return Content.Words
            End Get
        End Property

        Public ReadOnly Property Characters As Characters
            Get
                Return Content.Characters
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return New Bookmarks(DirectCast(Me, Document))
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(DirectCast(Me, Document))
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(DirectCast(Me, Document))
            End Get
        End Property

        Public ReadOnly Property Sections As Sections
            Get
                Return New Sections(SectionList)
            End Get
        End Property

        Public Sub Activate()
            pioApplication.SetActive(DirectCast(Me, Document))
        End Sub

        Public Sub Save()
            ' A document that was never saved throws here, unlike Word, which shows the Save As
            ' dialog.
            If pioFullName Is Nothing Then Throw New COMException("The document has never been saved.", &H800A1066)
            WriteTo(pioFullName)
        End Sub

        Public Sub SaveAs(Optional ByRef FileName As Object = Nothing, Optional ByRef FileFormat As Object = Nothing, Optional ByRef LockComments As Object = Nothing,
                          Optional ByRef Password As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef WritePassword As Object = Nothing,
                          Optional ByRef ReadOnlyRecommended As Object = Nothing, Optional ByRef EmbedTrueTypeFonts As Object = Nothing, Optional ByRef SaveNativePictureFormat As Object = Nothing,
                          Optional ByRef SaveFormsData As Object = Nothing, Optional ByRef SaveAsAOCELetter As Object = Nothing, Optional ByRef Encoding As Object = Nothing,
                          Optional ByRef InsertLineBreaks As Object = Nothing, Optional ByRef AllowSubstitutions As Object = Nothing, Optional ByRef LineEnding As Object = Nothing,
                          Optional ByRef AddBiDiMarks As Object = Nothing)
            ' FileFormat, the passwords and the other options are ignored, so the file is always
            ' this stub's XML, unlike Word, which writes the format that FileFormat names.
            Dim file As String = IO.Path.GetFullPath(If(Given(FileName), CStr(FileName), Name))
            WriteTo(file)
            pioFullName = file
        End Sub

        ''' <summary>Closes the document, saved first when SaveChanges says so.</summary>
        Public Sub Close(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            ' With SaveChanges left out or set to prompt, unsaved changes are dropped here without
            ' asking, unlike Word, which prompts. A document that was never saved is not saved
            ' even with wdSaveChanges.
            If Given(SaveChanges) AndAlso CInt(SaveChanges) = WdSaveOptions.wdSaveChanges AndAlso pioFullName IsNot Nothing Then Save()
            pioApplication.Documents.Remove(DirectCast(Me, Document))
        End Sub

#Region "File"
        ''' <summary>
        ''' Fields, comments, footnotes, content controls, inline shapes, tables of contents,
        ''' indexes, page setup and built-in properties are not written, so a reopened file lacks
        ''' them, unlike a document saved by Word.
        ''' </summary>
        Private Sub WriteTo(ByVal file As String)
            Dim root As XElement = Values.ToXml("Document")
            For Each p As Paragraph In ParagraphList
                Dim element As XElement = p.Values.ToXml("Paragraph")
                element.Add(p.Font.Values.ToXml("Font"), New XElement("Text", p.pioText))
                root.Add(element)
            Next
            For Each b As Bookmark In BookmarkList
                root.Add(New XElement("Bookmark", New XAttribute("Name", b.Name), New XAttribute("Start", b.pioStart), New XAttribute("End", b.pioEnd)))
            Next
            For Each s As Shape In ShapeList
                Dim element As XElement = s.Values.ToXml("Shape")
                element.Add(New XElement("Text", s.TextFrame.TextRange.Text))
                root.Add(element)
            Next
            For Each t As Table In TableList
                root.Add(New XElement("Table", New XAttribute("Rows", t.Rows.Count), New XAttribute("Columns", t.Columns.Count),
                                      t.CellList.Select(Function(c) New XElement("Cell", c.pioText))))
            Next
            For Each s As Section In SectionList
                root.Add(New XElement("Section", s.HeaderFooterList.Select(Function(h) New XElement("HeaderFooter", New XAttribute("Header", h.IsHeader), New XAttribute("Index", CInt(h.Index)), h.pioText))))
            Next
            For Each style As Style In Styles.Added
                root.Add(style.Values.ToXml("Style"))
            Next
            For Each r As Revision In Revisions
                root.Add(New XElement("Revision", New XAttribute("Author", r.Author), New XAttribute("Date", r.Date.ToString("o")), New XAttribute("Type", r.Type),
                                      If(r.Range Is Nothing, "", r.Range.Text)))
            Next
            ' A page break (Chr 12) is kept as a character reference, which XML's checks would refuse.
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(file, New Xml.XmlWriterSettings With {.CheckCharacters = False, .Indent = True})
                root.Save(writer)
            End Using
            Saved = True
        End Sub

        ''' <summary>Reads a file written by SaveAs; another file gives an empty document.</summary>
        Friend Sub Load(ByVal file As String)
            Dim root As XElement
            Try
                Using reader As Xml.XmlReader = Xml.XmlReader.Create(file, New Xml.XmlReaderSettings With {.CheckCharacters = False})
                    root = XDocument.Load(reader).Root
                End Using
            Catch ex As Exception
                Return
            End Try
            If root.Name <> "Document" Then Return
            Values.FromXml(root)
            ParagraphList.Clear()
            For Each element As XElement In root.Elements("Paragraph")
                Dim p As New Paragraph(DirectCast(Me, Document))
                p.Values.FromXml(element)
                p.Font.Values.FromXml(element.Element("Font"))
                p.pioText = element.Element("Text").Value
                ParagraphList.Add(p)
            Next
            If ParagraphList.Count = 0 Then ParagraphList.Add(New Paragraph(DirectCast(Me, Document)))
            For Each element As XElement In root.Elements("Bookmark")
                BookmarkList.Add(New Bookmark(DirectCast(Me, Document), element.@Name, CInt(element.@Start), CInt(element.@End)))
            Next
            For Each element As XElement In root.Elements("Shape")
                Dim s As New Shape(DirectCast(Me, Document))
                s.Values.FromXml(element)
                s.TextFrame.TextRange.Text = element.Element("Text").Value
                ShapeList.Add(s)
            Next
            For Each element As XElement In root.Elements("Table")
                Dim t As New Table(DirectCast(Me, Document), CInt(element.@Rows), CInt(element.@Columns))
                Dim cells As List(Of XElement) = element.Elements("Cell").ToList()
                For i As Integer = 0 To cells.Count - 1
                    t.CellList(i).pioText = cells(i).Value
                Next
                TableList.Add(t)
            Next
            SectionList.Clear()
            For Each element As XElement In root.Elements("Section")
                Dim s As New Section(DirectCast(Me, Document))
                For Each h As XElement In element.Elements("HeaderFooter")
                    s.Get(CBool(h.@Header), CType(CInt(h.@Index), WdHeaderFooterIndex)).pioText = h.Value
                Next
                SectionList.Add(s)
            Next
            If SectionList.Count = 0 Then SectionList.Add(New Section(DirectCast(Me, Document)))
            For Each element As XElement In root.Elements("Style")
                Dim style As New Style(DirectCast(Me, Document), "")
                style.Values.FromXml(element)
                Styles.Added.Add(style)
            Next
            For Each element As XElement In root.Elements("Revision")
                Dim r As New Revision With {.Author = element.@Author, .Date = DateTime.Parse(element.@Date, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind),
                                            .Type = CInt(element.@Type), .Range = New TextOnlyRange With {.Text = element.Value}}
                Revisions.List.Add(r)
            Next
            Saved = True
        End Sub
#End Region

    End Class

    Public Class Document
        Inherits _Document
        Friend Sub New(ByVal application As Application, ByVal fullName As String)
            MyBase.New(application, fullName)
        End Sub
    End Class

    ''' <summary>The document's built-in properties (Title, Author…), by name.</summary>
    Public Class DocumentProperties
        Private ReadOnly pioProperties As New Dictionary(Of String, DocumentProperty)(StringComparer.OrdinalIgnoreCase)
        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim key As String = If(TypeOf Index Is String, CStr(Index), [Enum].GetName(GetType(WdBuiltInProperty), CInt(Index)).Replace("wdProperty", ""))
                If Not pioProperties.ContainsKey(key) Then pioProperties(key) = New DocumentProperty With {.Name = key, .Value = ""}
                Return pioProperties(key)
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class MailMerge
        Public Property MainDocumentType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument
        Public Property ViewMailMergeFieldCodes As Integer
        Public ReadOnly Property DataSource As New NamedItem
        Public Sub OpenDataSource(ByVal Name As String, Optional ByRef Format As Object = Nothing, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing,
                                  Optional ByRef LinkToSource As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing,
                                  Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing,
                                  Optional ByRef WritePasswordTemplate As Object = Nothing, Optional ByRef Connection As Object = Nothing, Optional ByRef SQLStatement As Object = Nothing)
            ' Only the name is kept. The data file is not opened or read, so no records or merge
            ' fields come from it, unlike Word, which connects to the source.
            DataSource.Name = Name
            If MainDocumentType = WdMailMergeMainDocType.wdNotAMergeDocument Then MainDocumentType = WdMailMergeMainDocType.wdFormLetters
        End Sub
        Public ReadOnly Property State As WdMailMergeState
            Get
                If MainDocumentType = WdMailMergeMainDocType.wdNotAMergeDocument Then Return WdMailMergeState.wdNormalDocument
                If DataSource.Name <> "" Then Return WdMailMergeState.wdMainAndDataSource
                Return WdMailMergeState.wdMainDocumentOnly
            End Get
        End Property
    End Class

    ''' <summary>The document's envelope: its addresses exist once an envelope is inserted (Word's error 5852 before).</summary>
    Public Class Envelope
        Public Property DefaultSize As String = ""
        Private pioAddress As TextOnlyRange
        Private pioReturnAddress As TextOnlyRange
        Public ReadOnly Property Address As Range
            Get
                Return Exists(pioAddress)
            End Get
        End Property
        Public ReadOnly Property ReturnAddress As Range
            Get
                Return Exists(pioReturnAddress)
            End Get
        End Property
        Private Shared Function Exists(ByVal address As TextOnlyRange) As Range
            If address Is Nothing Then Throw New COMException("The active document doesn't include an envelope.", &H800A16DC)
            Return address
        End Function
        ''' <summary>Adds the envelope with its recipient's address and, unless omitted, its return address.</summary>
        Public Sub Insert(Optional ByRef ExtractAddress As Object = Nothing, Optional ByRef Address As Object = Nothing, Optional ByRef AutoText As Object = Nothing,
                          Optional ByRef OmitReturnAddress As Object = Nothing, Optional ByRef ReturnAddress As Object = Nothing)
            pioAddress = New TextOnlyRange With {.Text = If(Given(Address), CStr(Address), "")}
            pioReturnAddress = If(Given(OmitReturnAddress) AndAlso CBool(OmitReturnAddress), Nothing, New TextOnlyRange With {.Text = If(Given(ReturnAddress), CStr(ReturnAddress), "")})
        End Sub
    End Class

    Public Class PageSetup
        Inherits StandInObject
        Public ReadOnly Property TextColumns As TextColumns
            Get
                Return New TextColumns(Me)
            End Get
        End Property
        Public Property Orientation As WdOrientation
            Get
                Return GetValue("Orientation", WdOrientation.wdOrientPortrait)
            End Get
            Set(value As WdOrientation)
                SetValue("Orientation", value)
            End Set
        End Property
        Public Property OddAndEvenPagesHeaderFooter As Integer
            Get
                Return GetValue("OddAndEvenPagesHeaderFooter", 0)
            End Get
            Set(value As Integer)
                SetValue("OddAndEvenPagesHeaderFooter", value)
            End Set
        End Property
        Public Property DifferentFirstPageHeaderFooter As Integer
            Get
                Return GetValue("DifferentFirstPageHeaderFooter", 0)
            End Get
            Set(value As Integer)
                SetValue("DifferentFirstPageHeaderFooter", value)
            End Set
        End Property
        Public Property TopMargin As Single
            Get
                Return GetValue("TopMargin", 70.85F)
            End Get
            Set(value As Single)
                SetValue("TopMargin", value)
            End Set
        End Property
    End Class

    ''' <summary>The page's text columns: their number, kept in the page setup.</summary>
    Public Class TextColumns
        Private ReadOnly pioPageSetup As PageSetup
        Friend Sub New(ByVal pageSetup As PageSetup)
            pioPageSetup = pageSetup
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pioPageSetup.Values.GetValue("TextColumns", 1)
            End Get
        End Property
        Public Sub SetCount(ByVal NumColumns As Integer)
            pioPageSetup.Values("TextColumns") = NumColumns
        End Sub
    End Class

End Namespace
