' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): a presentation, its
' slides, designs and layouts, its windows and its slide show. Held in memory; SaveAs writes the
' presentation as the stand-in's plain XML (Node.vb), which Open reads back.
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>The presentation's interface, as the interop assembly names it.</summary>
    Public Interface _Presentation
        ReadOnly Property Name As String
        ReadOnly Property FullName As String
    End Interface

    ''' <summary>The slide's interface, as the interop assembly names it.</summary>
    Public Interface _Slide
        ReadOnly Property Shapes As Shapes
        ReadOnly Property TimeLine As TimeLine
    End Interface

    Public Class Presentation
        Inherits Node
        Implements _Presentation

        Public Property SnapToGrid As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("SnapToGrid", MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("SnapToGrid", value)
            End Set
        End Property

        ''' <summary>The presentation's sections.</summary>
        Public ReadOnly Property SectionProperties As SectionProperties
            Get
                Return New SectionProperties(Me)
            End Get
        End Property

        Friend pioName As String
        Friend pioPath As String = ""
        Friend pioReadOnly As Boolean
        Friend pioClosed As Boolean
        Private Shared ReadOnly pioLayoutNames As String() = {"Title Slide", "Title and Content", "Section Header", "Two Content", "Comparison", "Title Only", "Blank", "Content with Caption", "Picture with Caption", "Title and Vertical Text", "Vertical Title and Text"}
        Private Shared ReadOnly pioLayoutTypes As PpSlideLayout() = {PpSlideLayout.ppLayoutTitle, PpSlideLayout.ppLayoutObject, PpSlideLayout.ppLayoutSectionHeader, PpSlideLayout.ppLayoutTwoObjects, PpSlideLayout.ppLayoutComparison, PpSlideLayout.ppLayoutTitleOnly, PpSlideLayout.ppLayoutBlank, PpSlideLayout.ppLayoutContentWithCaption, PpSlideLayout.ppLayoutPictureWithCaption, PpSlideLayout.ppLayoutVerticalTitleAndText, PpSlideLayout.ppLayoutVerticalTitleAndTextOverChart}

        ''' <summary>A first design with its master and the usual layouts, and a window when asked for.</summary>
        Friend Sub Init(ByVal withWindow As Boolean)
            If Children("Designs").Count = 0 Then Designs.Add("Office Theme")
            If withWindow AndAlso Children("Windows").Count = 0 Then AddChild(Of DocumentWindow)("Windows")
        End Sub

        ''' <summary>
        ''' A file that is not well-formed XML, or whose root is not a presentation node of this
        ''' stub, opens here as a new empty presentation with no error, unlike PowerPoint, which
        ''' raises an error for a file it cannot read; a missing file still throws, from
        ''' XDocument.Load.
        ''' </summary>
        Friend Shared Function Load(ByVal file As String, ByVal app As Node) As Presentation
            Try
                Dim root As XElement = XDocument.Load(file).Root
                If root.Name = "Node" AndAlso CStr(root.Attribute("Kind")) = "Presentation" Then Return CType(FromXml(root, app), Presentation)
            Catch ex As Xml.XmlException
            End Try
            Dim p As New Presentation()
            p.pioParent = app
            Return p
        End Function

        Friend Shared Function DefaultLayoutName(ByVal layout As PpSlideLayout) As String
            Dim i As Integer = Array.IndexOf(pioLayoutTypes, layout)
            Return If(i < 0, "Title and Content", pioLayoutNames(i))
        End Function

        Friend Shared Function DefaultLayoutType(ByVal name As String) As PpSlideLayout
            Dim i As Integer = Array.IndexOf(pioLayoutNames, name)
            Return If(i < 0, PpSlideLayout.ppLayoutCustom, pioLayoutTypes(i))
        End Function

        Friend Shared ReadOnly Property DefaultLayoutNames As String()
            Get
                Return pioLayoutNames
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return CType(pioParent, Application)
            End Get
        End Property

        Public ReadOnly Property Name As String Implements _Presentation.Name
            Get
                Return pioName
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return pioPath
            End Get
        End Property

        Public ReadOnly Property FullName As String Implements _Presentation.FullName
            Get
                Return If(pioPath = "", pioName, IO.Path.Combine(pioPath, pioName))
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As MsoTriState
            Get
                Return If(pioReadOnly, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Property Saved As MsoTriState
            Get
                ' Saved is only a stored value here: later edits leave it msoTrue, unlike
                ' PowerPoint, where any change sets it back to msoFalse. Since it is stored, it is
                ' also written into the file and comes back as msoTrue after the file is opened
                ' again.
                Return GetValue(Of MsoTriState)("Saved", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Saved", value)
            End Set
        End Property

        Public Property Final As Boolean
            Get
                Return GetValue(Of Boolean)("Final")
            End Get
            Set(ByVal value As Boolean)
                SetValue("Final", value)
            End Set
        End Property

        ''' <summary>The name of the first design's template (its theme).</summary>
        Public ReadOnly Property TemplateName As String
            Get
                Return If(Designs.Count = 0, "", Designs(1).Name)
            End Get
        End Property

        Public ReadOnly Property Slides As Slides
            Get
                Return New Slides(Me)
            End Get
        End Property

        Public ReadOnly Property Designs As Designs
            Get
                Return New Designs(Me)
            End Get
        End Property

        Public ReadOnly Property SlideMaster As Master
            Get
                Return Designs(1).SlideMaster
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return Part(Of Tags)("Tags")
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return Part(Of PageSetup)("PageSetup")
            End Get
        End Property

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return Part(Of PrintOptions)("PrintOptions")
            End Get
        End Property

        Public ReadOnly Property SlideShowSettings As SlideShowSettings
            Get
                Return Part(Of SlideShowSettings)("SlideShowSettings")
            End Get
        End Property

        Public ReadOnly Property Windows As DocumentWindows
            Get
                Return New DocumentWindows(Application, Me)
            End Get
        End Property

        Public ReadOnly Property SlideShowWindow As SlideShowWindow
            Get
                ' Returns Nothing when no slide show of this presentation is running, whereas
                ' PowerPoint raises an error for that request.
                Return Application.pioSlideShows.FirstOrDefault(Function(w) w.Presentation Is Me)
            End Get
        End Property

        Public Function NewWindow() As DocumentWindow
            Return AddChild(Of DocumentWindow)("Windows")
        End Function

        Public Sub Save()
            If pioPath = "" Then Throw New COMException("Presentation.Save : the presentation has never been saved.")
            SaveAs(FullName)
        End Sub

        ''' <summary>Writes the presentation (the stand-in's XML) and gives it that name.</summary>
        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            Dim full As String = IO.Path.GetFullPath(FileName)
            If IO.Path.GetExtension(full) = "" Then full &= If(FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLTemplate OrElse FileFormat = PpSaveAsFileType.ppSaveAsTemplate, ".potx", ".pptx")
            ' Whatever FileFormat says, the file holds this stub's XML tree, not a real
            ' presentation file. FileFormat only picks the extension when the name has none, and
            ' EmbedTrueTypeFonts is ignored. PowerPoint writes the file in the format asked for.
            Write(full)
            pioName = IO.Path.GetFileName(full)
            pioPath = IO.Path.GetDirectoryName(full)
            pioReadOnly = False
            Saved = MsoTriState.msoTrue
        End Sub

        Public Sub SaveCopyAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            ' Writes the same XML as SaveAs and ignores both FileFormat and EmbedTrueTypeFonts. As
            ' in PowerPoint, Name, Path, ReadOnly and Saved stay as they were.
            Write(IO.Path.GetFullPath(FileName))
        End Sub

        Private Sub Write(ByVal file As String)
            ' A missing folder is created here, so saving always finds its folder, whereas
            ' PowerPoint fails to save into a folder that does not exist.
            Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            Dim parent As Node = pioParent
            Dim doc As New XDocument(ToXml("Presentation"))
            doc.Save(file)
        End Sub

        ''' <summary>Closes the presentation and its windows and slide show, unsaved changes lost.</summary>
        Public Sub Close()
            If pioClosed Then Return
            pioClosed = True
            Application.pioSlideShows.RemoveAll(Function(w) w.Presentation Is Me)
            Application.Children("Presentations").Remove(Me)
        End Sub


        ''' <summary>The master of the handouts.</summary>
        Public ReadOnly Property HandoutMaster As Master
            Get
                Return Part(Of Master)("HandoutMaster")
            End Get
        End Property

        ''' <summary>Applies a theme file (.thmx) to every design: the design takes the theme's name.</summary>
        Public Sub ApplyTheme(ByVal themeName As String)
            If Not File.Exists(themeName) Then Throw New COMException("Presentation.ApplyTheme : the file " & themeName & " was not found.")
            For Each d As Design In Designs
                d.Name = IO.Path.GetFileNameWithoutExtension(themeName)
                d.SlideMaster.Theme.ThemeColorScheme.Load(themeName)
                d.SlideMaster.Theme.ThemeFontScheme.Load(themeName)
            Next
        End Sub

        Public ReadOnly Property Signatures As SignatureSet
            Get
                If pioSignatures Is Nothing Then pioSignatures = New SignatureSet()
                Return pioSignatures
            End Get
        End Property

        Private pioSignatures As SignatureSet

        Public ReadOnly Property CommandBars As CommandBars
            Get
                Return Application.CommandBars
            End Get
        End Property

        ''' <summary>Office's built-in properties, dated from the presentation's creation.</summary>
        Public ReadOnly Property BuiltInDocumentProperties As DocumentProperties
            Get
                If pioProperties Is Nothing Then
                    pioProperties = New DocumentProperties(True)
                    If HasValue("Created") Then pioProperties("Creation Date").Value = GetValue(Of Date)("Created")
                End If
                Return pioProperties
            End Get
        End Property

        Private pioProperties As DocumentProperties
    End Class

    Public Class Slides
        Inherits NodeList(Of Slide)

        Friend Sub New(ByVal p As Presentation)
            MyBase.New(p, "Slides")
        End Sub

        Private ReadOnly Property Presentation As Presentation
            Get
                Return CType(pioOwner, Presentation)
            End Get
        End Property

        ''' <summary>A new slide at that 1-based index, on the layout of that type.</summary>
        Public Function Add(ByVal Index As Integer, ByVal Layout As PpSlideLayout) As Slide
            Dim name As String = Presentation.DefaultLayoutName(Layout)
            Dim cl As CustomLayout = Nothing
            For Each c As CustomLayout In Presentation.SlideMaster.CustomLayouts
                If c.Name = name Then cl = c
            Next
            Return AddSlide(Index, If(cl, Presentation.SlideMaster.CustomLayouts(1)))
        End Function

        ''' <summary>A new slide at that 1-based index on that layout, with a copy of the layout's placeholders.</summary>
        Public Function AddSlide(ByVal Index As Integer, ByVal pCustomLayout As CustomLayout) As Slide
            ' AddChild appends when the list index is below 0 or past the end. So an Index of 0,
            ' or one greater than Count + 1, silently adds the slide last here, where PowerPoint
            ' raises an out-of-range error.
            Dim s As Slide = pioOwner.AddChild(Of Slide)("Slides", Index - 1)
            ' The multiplication by zero leaves only NextId. IDs start at 256, one above the
            ' highest ID among the slides present. Example: with slides 256 and 257, deleting 257
            ' and adding a slide gives 257 again. PowerPoint does not give a deleted slide's ID to
            ' a new slide.
            Dim id As Integer = pioOwner.GetType().GetHashCode() * 0 + NextId()
            s.SetSlideID(id)
            s.CustomLayout = pCustomLayout
            For Each sh As Shape In pCustomLayout.Shapes
                If sh.Type = MsoShapeType.msoPlaceholder Then s.Shapes.AddCopy(sh)
            Next
            Return s
        End Function

        Private Function NextId() As Integer
            Dim max As Integer = 255
            For Each s As Slide In Items
                max = Math.Max(max, s.SlideID)
            Next
            Return max + 1
        End Function

        Public Function FindBySlideID(ByVal SlideID As Integer) As Slide
            For Each s As Slide In Items
                If s.SlideID = SlideID Then Return s
            Next
            Throw New COMException("Slides.FindBySlideID : no slide has the id " & SlideID & ".")
        End Function

        ''' <summary>The slides of those 1-based indexes or names (all when none is given).</summary>
        Public Function Range(Optional ByVal Index As Object = Nothing) As SlideRange
            Dim r As New SlideRange()
            If Index Is Nothing Then
                r.pioSlides.AddRange(Items.Cast(Of Slide))
            ElseIf TypeOf Index Is Array Then
                For Each i As Object In CType(Index, Array)
                    r.pioSlides.Add(Item(i))
                Next
            Else
                r.pioSlides.Add(Item(Index))
            End If
            Return r
        End Function

    End Class

    Public Class Slide
        Inherits Node
        Implements _Slide

        ''' <summary>The hyperlinks of the slide: those its shapes' click actions lead to, and those on their text.</summary>
        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Dim found As New List(Of Hyperlink)
                For Each s As Shape In Shapes
                    If s.ActionSettings(PpMouseActivation.ppMouseClick).Action = PpActionType.ppActionHyperlink Then found.Add(s.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink)
                    If s.HasTextFrame = MsoTriState.msoTrue Then found.AddRange(s.TextFrame.Hyperlinks())
                Next
                Return New Hyperlinks(found.ToArray())
            End Get
        End Property

        Friend Sub SetSlideID(ByVal id As Integer)
            SetValue("SlideID", id)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Ancestor(Of Application)()
            End Get
        End Property

        Public ReadOnly Property SlideID As Integer
            Get
                Return GetValue(Of Integer)("SlideID")
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return pioParent.Children("Slides").IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                ' Always equal to the slide's position here. PowerPoint's SlideNumber also counts
                ' from the page setup's first slide number, so the two can differ there.
                Return SlideIndex
            End Get
        End Property

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "Slide" & SlideID)
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public ReadOnly Property Shapes As Shapes Implements _Slide.Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return Part(Of Tags)("Tags")
            End Get
        End Property

        ''' <summary>The slide's layout, kept by name (the layouts of the presentation's first master).</summary>
        Public Property CustomLayout As CustomLayout
            Get
                Dim name As String = GetValue(Of String)("CustomLayout")
                Dim p As Presentation = Ancestor(Of Presentation)()
                For Each d As Design In p.Designs
                    For Each c As CustomLayout In d.SlideMaster.CustomLayouts
                        If c.Name = name Then Return c
                    Next
                Next
                Return p.SlideMaster.CustomLayouts(1)
            End Get
            Set(ByVal value As CustomLayout)
                SetValue("CustomLayout", value.Name)
            End Set
        End Property

        Public Property Layout As PpSlideLayout
            Get
                Return Presentation.DefaultLayoutType(CustomLayout.Name)
            End Get
            Set(ByVal value As PpSlideLayout)
                Dim name As String = Presentation.DefaultLayoutName(value)
                ' Only the layout's name is stored, and the slide's shapes are left as they were,
                ' whereas PowerPoint rearranges the slide's placeholders for the new layout. A
                ' type with no entry in the table is stored as "Title and Content". A name no
                ' layout carries reads back as the first master's first layout.
                SetValue("CustomLayout", name)
            End Set
        End Property

        Public ReadOnly Property Design As Design
            Get
                Return CustomLayout.Design
            End Get
        End Property

        Public ReadOnly Property Master As Master
            Get
                Return Design.SlideMaster
            End Get
        End Property

        Public ReadOnly Property SlideShowTransition As SlideShowTransition
            Get
                Return Part(Of SlideShowTransition)("SlideShowTransition")
            End Get
        End Property

        Public ReadOnly Property TimeLine As TimeLine Implements _Slide.TimeLine
            Get
                Return Part(Of TimeLine)("TimeLine")
            End Get
        End Property

        Public ReadOnly Property Comments As Comments
            Get
                Return New Comments(Me)
            End Get
        End Property

        Public ReadOnly Property HeadersFooters As HeadersFooters
            Get
                Return Part(Of HeadersFooters)("HeadersFooters")
            End Get
        End Property

        Public ReadOnly Property Background As ShapeRange
            Get
                Return New ShapeRange(Part(Of Shape)("Background"))
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("Slides").Remove(Me)
        End Sub

        Public Sub [Select]()
            Dim p As Presentation = Ancestor(Of Presentation)()
            If p.Windows.Count > 0 Then p.Windows(1).View.GotoSlide(SlideIndex)
        End Sub


        ''' <summary>The notes page: a slide image and the notes' body placeholder.</summary>
        Public ReadOnly Property NotesPage As SlideRange
            Get
                Dim notes As Slide = Part(Of Slide)("NotesPage")
                If notes.Shapes.Count = 0 Then
                    notes.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle)
                    notes.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody)
                End If
                Return New SlideRange(notes)
            End Get
        End Property
    End Class

    ''' <summary>Some slides; what is read of it is read of the first, what is set is set on all.</summary>
    Public Class SlideRange
        Implements IEnumerable

        Friend ReadOnly pioSlides As New List(Of Slide)

        Public Sub New()
        End Sub

        Friend Sub New(ByVal s As Slide)
            pioSlides.Add(s)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioSlides.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Slide
            Get
                Return pioSlides(CInt(index) - 1)
            End Get
        End Property

        Private ReadOnly Property First As Slide
            Get
                If pioSlides.Count = 0 Then Throw New COMException("SlideRange : the range holds no slide.")
                Return pioSlides(0)
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return First.SlideIndex
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                Return First.SlideNumber
            End Get
        End Property

        Public ReadOnly Property SlideID As Integer
            Get
                Return First.SlideID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return First.Name
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return First.Shapes
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return First.Tags
            End Get
        End Property

        Public ReadOnly Property SlideShowTransition As SlideShowTransition
            Get
                Return First.SlideShowTransition
            End Get
        End Property

        Public ReadOnly Property TimeLine As TimeLine
            Get
                Return First.TimeLine
            End Get
        End Property

        Public ReadOnly Property Design As Design
            Get
                Return First.Design
            End Get
        End Property

        Public Property CustomLayout As CustomLayout
            Get
                Return First.CustomLayout
            End Get
            Set(ByVal value As CustomLayout)
                For Each s In pioSlides
                    s.CustomLayout = value
                Next
            End Set
        End Property

        Public Property Layout As PpSlideLayout
            Get
                Return First.Layout
            End Get
            Set(ByVal value As PpSlideLayout)
                For Each s In pioSlides
                    s.Layout = value
                Next
            End Set
        End Property

        Public Sub Delete()
            For Each s In pioSlides.ToArray()
                s.Delete()
            Next
        End Sub

        Public Sub [Select]()
            First.Select()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioSlides.GetEnumerator()
        End Function

    End Class

    Public Class Designs
        Inherits NodeList(Of Design)

        Friend Sub New(ByVal p As Presentation)
            MyBase.New(p, "Designs")
        End Sub

        ''' <summary>A new design with its master and the usual layouts (each with a title placeholder).</summary>
        Public Function Add(ByVal designName As String, Optional ByVal Index As Integer = -1) As Design
            Dim d As Design = pioOwner.AddChild(Of Design)("Designs", If(Index < 1, -1, Index - 1))
            d.Name = designName
            For Each n As String In Presentation.DefaultLayoutNames
                Dim c As CustomLayout = d.SlideMaster.CustomLayouts.Add(d.SlideMaster.CustomLayouts.Count + 1)
                c.Name = n
                If n <> "Blank" Then c.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle)
                If n <> "Blank" AndAlso n <> "Title Only" AndAlso n <> "Section Header" Then c.Shapes.AddPlaceholder(If(n = "Title Slide", PpPlaceholderType.ppPlaceholderSubtitle, PpPlaceholderType.ppPlaceholderObject))
            Next
            Return d
        End Function

        ''' <summary>Applies a template: a design of that file's name.</summary>
        Public Function Load(ByVal TemplateName As String, Optional ByVal Index As Integer = -1) As Design
            ' The template file is never opened or even checked. Only its file name, without
            ' folder or extension, becomes the new design's name, and the design gets the same
            ' default layouts as Add. PowerPoint reads the template and raises an error when the
            ' file is missing.
            Return Add(IO.Path.GetFileNameWithoutExtension(TemplateName), Index)
        End Function

    End Class

    Public Class Design
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return pioParent.Children("Designs").IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property SlideMaster As Master
            Get
                Return Part(Of Master)("SlideMaster")
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("Designs").Remove(Me)
        End Sub

    End Class

    Public Class Master
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", If(Design Is Nothing, "", Design.Name))
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        ''' <summary>The design of a slide master (Nothing for the handout master).</summary>
        Public ReadOnly Property Design As Design
            Get
                Return TryCast(pioParent, Design)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property CustomLayouts As CustomLayouts
            Get
                Return New CustomLayouts(Me)
            End Get
        End Property

        Public ReadOnly Property Background As ShapeRange
            Get
                Return New ShapeRange(Part(Of Shape)("Background"))
            End Get
        End Property

        Public ReadOnly Property TextStyles As TextStyles
            Get
                Return New TextStyles(Me)
            End Get
        End Property

        Public ReadOnly Property HeadersFooters As HeadersFooters
            Get
                Return Part(Of HeadersFooters)("HeadersFooters")
            End Get
        End Property

        Friend Function TextStyle(ByVal type As PpTextStyleType) As TextStyle
            Return Part(Of TextStyle)("TextStyle" & CInt(type))
        End Function


        ''' <summary>The master's theme (colours and fonts), Office's default until a theme is applied.</summary>
        Public ReadOnly Property Theme As OfficeTheme
            Get
                If pioTheme Is Nothing Then pioTheme = New OfficeTheme()
                Return pioTheme
            End Get
        End Property

        Private pioTheme As OfficeTheme
    End Class

    Public Class CustomLayouts
        Inherits NodeList(Of CustomLayout)

        Friend Sub New(ByVal m As Master)
            MyBase.New(m, "CustomLayouts")
        End Sub

        Public Function Add(ByVal Index As Integer) As CustomLayout
            Dim c As CustomLayout = pioOwner.AddChild(Of CustomLayout)("CustomLayouts", Index - 1)
            c.Name = "Custom Layout"
            Return c
        End Function

    End Class

    Public Class CustomLayout
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return pioParent.Children("CustomLayouts").IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Design As Design
            Get
                Return Ancestor(Of Design)()
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("CustomLayouts").Remove(Me)
        End Sub


        Public Property MatchingName As String
            Get
                Return GetValue(Of String)("MatchingName", Name)
            End Get
            Set(ByVal value As String)
                SetValue("MatchingName", value)
            End Set
        End Property

        Public ReadOnly Property Background As ShapeRange
            Get
                Return New ShapeRange(Part(Of Shape)("Background"))
            End Get
        End Property

    End Class

    ''' <summary>The master's text styles (title, body, other), each with its levels' fonts.</summary>
    Public Class TextStyles
        Private ReadOnly pioMaster As Master

        Friend Sub New(ByVal m As Master)
            pioMaster = m
        End Sub

        Default Public ReadOnly Property Item(ByVal Type As PpTextStyleType) As TextStyle
            Get
                Return pioMaster.TextStyle(Type)
            End Get
        End Property
    End Class

    Public Class TextStyle
        Inherits Node

        Public ReadOnly Property Ruler As Ruler
            Get
                Return Part(Of Ruler)("Ruler")
            End Get
        End Property

        Public ReadOnly Property Levels As TextStyleLevels
            Get
                Return New TextStyleLevels(Me)
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return Part(Of TextFrame)("TextFrame")
            End Get
        End Property

        Friend Function Level(ByVal i As Integer) As TextStyleLevel
            While Children("Levels").Count < 5
                AddChild(Of TextStyleLevel)("Levels")
            End While
            Return CType(Children("Levels")(i - 1), TextStyleLevel)
        End Function
    End Class

    Public Class TextStyleLevels
        Private ReadOnly pioStyle As TextStyle

        Friend Sub New(ByVal s As TextStyle)
            pioStyle = s
        End Sub

        Default Public ReadOnly Property Item(ByVal Level As Integer) As TextStyleLevel
            Get
                Return pioStyle.Level(Level)
            End Get
        End Property
    End Class

    Public Class TextStyleLevel
        Inherits Node

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Part(Of TextFormat)("Format"))
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(Part(Of TextFormat)("Format"))
            End Get
        End Property
    End Class

    ''' <summary>Named values (keys in upper case, as PowerPoint keeps them).</summary>
    Public Class Tags
        Inherits Node

        Private Function Keys() As List(Of String)
            Dim s As String = GetValue(Of String)("Keys", "")
            Return If(s = "", New List(Of String), s.Split(ChrW(1)).ToList())
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Keys().Count
            End Get
        End Property

        Public Sub Add(ByVal Name As String, ByVal Value As String)
            Dim k = Keys()
            Dim key As String = Name.ToUpperInvariant()
            If Not k.Contains(key) Then
                k.Add(key)
                SetValue("Keys", String.Join(ChrW(1), k))
            End If
            SetValue("Tag." & key, Value)
        End Sub

        ''' <summary>The value of that tag, an empty string when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As String
            Get
                Return GetValue(Of String)("Tag." & Name.ToUpperInvariant(), "")
            End Get
        End Property

        Public Function Name(ByVal Index As Integer) As String
            Return Keys()(Index - 1)
        End Function

        Public Function Value(ByVal Index As Integer) As String
            Return Item(Keys()(Index - 1))
        End Function

        Public Sub Delete(ByVal Name As String)
            Dim k = Keys()
            k.Remove(Name.ToUpperInvariant())
            SetValue("Keys", String.Join(ChrW(1), k))
            SetValue("Tag." & Name.ToUpperInvariant(), Nothing)
        End Sub

    End Class

    Public Class PageSetup
        Inherits Node

        Public Property SlideOrientation As MsoOrientation
            Get
                Return GetValue(Of MsoOrientation)("SlideOrientation", MsoOrientation.msoOrientationHorizontal)
            End Get
            Set(ByVal value As MsoOrientation)
                SetValue("SlideOrientation", value)
            End Set
        End Property

        Public Property NotesOrientation As MsoOrientation
            Get
                Return GetValue(Of MsoOrientation)("NotesOrientation", MsoOrientation.msoOrientationVertical)
            End Get
            Set(ByVal value As MsoOrientation)
                SetValue("NotesOrientation", value)
            End Set
        End Property

        Public Property SlideSize As PpSlideSizeType
            Get
                Return GetValue(Of PpSlideSizeType)("SlideSize", PpSlideSizeType.ppSlideSizeOnScreen16x9)
            End Get
            Set(ByVal value As PpSlideSizeType)
                SetValue("SlideSize", value)
            End Set
        End Property

    End Class

    Public Class HeadersFooters
        Inherits Node

        Public ReadOnly Property SlideNumber As HeaderFooter
            Get
                Return Part(Of HeaderFooter)("SlideNumber")
            End Get
        End Property

    End Class

    Public Class HeaderFooter
        Inherits Node

        Public Property Visible As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Visible", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Visible", value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return GetValue(Of String)("Text", "")
            End Get
            Set(ByVal value As String)
                SetValue("Text", value)
            End Set
        End Property
    End Class

    Public Class Comments
        Inherits NodeList(Of Comment)

        Friend Sub New(ByVal s As Slide)
            MyBase.New(s, "Comments")
        End Sub

        ''' <summary>
        ''' Left, Top and AuthorInitials are ignored and only Author and Text are kept, whereas
        ''' PowerPoint stores the comment's position and the author's initials with it.
        ''' </summary>
        Public Function Add(ByVal Left As Single, ByVal Top As Single, ByVal Author As String, ByVal AuthorInitials As String, ByVal Text As String) As Comment
            Dim c As Comment = pioOwner.AddChild(Of Comment)("Comments")
            c.SetText(Author, Text)
            Return c
        End Function
    End Class

    Public Class Comment
        Inherits Node

        Friend Sub SetText(ByVal author As String, ByVal text As String)
            SetValue("Author", author)
            SetValue("Text", text)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return GetValue(Of String)("Text", "")
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("Comments").Remove(Me)
        End Sub
    End Class


    ''' <summary>The sections of a presentation: each a name and the index of its first slide.</summary>
    Public Class SectionProperties
        Private ReadOnly pioPresentation As Presentation

        Friend Sub New(ByVal p As Presentation)
            pioPresentation = p
        End Sub

        Private ReadOnly Property Sections As List(Of Node)
            Get
                Return pioPresentation.Children("Sections")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Sections.Count
            End Get
        End Property

        Public Function Name(ByVal sectionIndex As Integer) As String
            Return CType(Sections(sectionIndex - 1), Section).Name
        End Function

        Public Function FirstSlide(ByVal sectionIndex As Integer) As Integer
            Return CType(Sections(sectionIndex - 1), Section).FirstSlide
        End Function

    End Class

    Public Class Section
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public Property FirstSlide As Integer
            Get
                Return GetValue(Of Integer)("FirstSlide", 1)
            End Get
            Set(ByVal value As Integer)
                SetValue("FirstSlide", value)
            End Set
        End Property
    End Class

    Public Class Hyperlinks
        Private ReadOnly pioLinks As Hyperlink()

        Friend Sub New(ByVal links As Hyperlink())
            pioLinks = links
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioLinks.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Hyperlink
            Get
                Return pioLinks(Index - 1)
            End Get
        End Property
    End Class

End Namespace
