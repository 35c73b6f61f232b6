' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the document windows
' of a presentation, their view, panes and selection, and the slide show windows.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>The windows of one presentation, or of all (presentation Nothing).</summary>
    Public Class DocumentWindows
        Implements IEnumerable

        Private ReadOnly pioApp As Application
        Private ReadOnly pioPresentation As Presentation

        Friend Sub New(ByVal app As Application, ByVal p As Presentation)
            pioApp = app
            pioPresentation = p
        End Sub

        Private Function All() As List(Of DocumentWindow)
            Dim l As New List(Of DocumentWindow)
            For Each p As Presentation In pioApp.Children("Presentations").ToArray()
                If pioPresentation Is Nothing OrElse p Is pioPresentation Then l.AddRange(p.Children("Windows").Cast(Of DocumentWindow))
            Next
            Return l
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As DocumentWindow
            Get
                Return All()(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class DocumentWindow
        Inherits Node

        Public ReadOnly Property Presentation As Presentation
            Get
                Return CType(pioParent, Presentation)
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Presentation.Application
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return Presentation.Name
            End Get
        End Property

        Public ReadOnly Property Active As MsoTriState
            Get
                Return If(Presentation.Application.pioActive Is Presentation, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Property ViewType As PpViewType
            Get
                Return GetValue(Of PpViewType)("ViewType", PpViewType.ppViewNormal)
            End Get
            Set(ByVal value As PpViewType)
                SetValue("ViewType", value)
            End Set
        End Property

        Public Property WindowState As PpWindowState
            Get
                Return GetValue(Of PpWindowState)("WindowState", PpWindowState.ppWindowNormal)
            End Get
            Set(ByVal value As PpWindowState)
                SetValue("WindowState", value)
            End Set
        End Property

        Public ReadOnly Property View As View
            Get
                Return Part(Of View)("View")
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return Part(Of Selection)("Selection")
            End Get
        End Property

        Public ReadOnly Property Panes As Panes
            Get
                Return New Panes(Me)
            End Get
        End Property

        ''' <summary>The pane last activated, else the pane of the slide (normal view: outline, slide, notes).</summary>
        Public ReadOnly Property ActivePane As Pane
            Get
                Return Panes(Math.Min(GetValue(Of Integer)("ActivePane", 2), Panes.Count))
            End Get
        End Property

        Public Sub Activate()
            Presentation.Application.pioActive = Presentation
        End Sub

        Public Sub Close()
            Presentation.Children("Windows").Remove(Me)
            If Presentation.Children("Windows").Count = 0 Then Presentation.Close()
        End Sub

    End Class

    Public Class Panes
        Implements IEnumerable

        Private ReadOnly pioWindow As DocumentWindow

        Friend Sub New(ByVal w As DocumentWindow)
            pioWindow = w
        End Sub

        Friend Function All() As List(Of Pane)
            Dim l = pioWindow.Children("Panes")
            If pioWindow.ViewType = PpViewType.ppViewNormal Then
                While l.Count < 3
                    pioWindow.AddChild(Of Pane)("Panes")
                End While
            ElseIf l.Count = 0 Then
                pioWindow.AddChild(Of Pane)("Panes")
            End If
            Return l.Cast(Of Pane).Take(If(pioWindow.ViewType = PpViewType.ppViewNormal, 3, 1)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Pane
            Get
                Return All()(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class Pane
        Inherits Node

        Public ReadOnly Property ViewType As PpViewType
            Get
                Dim w As DocumentWindow = CType(pioParent, DocumentWindow)
                If w.ViewType <> PpViewType.ppViewNormal Then Return w.ViewType
                Select Case pioParent.Children("Panes").IndexOf(Me)
                    Case 0 : Return PpViewType.ppViewThumbnails
                    Case 1 : Return PpViewType.ppViewSlide
                    Case Else : Return PpViewType.ppViewNotesPage
                End Select
            End Get
        End Property

        Public ReadOnly Property Active As MsoTriState
            Get
                Return If(CType(pioParent, DocumentWindow).ActivePane Is Me, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Sub Activate()
            Dim w As DocumentWindow = CType(pioParent, DocumentWindow)
            w.SetValue("ActivePane", w.Panes.All().IndexOf(Me) + 1)
        End Sub
    End Class

    ''' <summary>The window's view: which slide it shows.</summary>
    Public Class View
        Inherits Node

        Private ReadOnly Property Window As DocumentWindow
            Get
                Return CType(pioParent, DocumentWindow)
            End Get
        End Property

        Public ReadOnly Property Type As PpViewType
            Get
                Return Window.ViewType
            End Get
        End Property

        Public Sub GotoSlide(ByVal Index As Integer)
            If Index < 1 OrElse Index > Window.Presentation.Slides.Count Then Throw New COMException("View.GotoSlide : Index out of range.")
            SetValue("SlideID", Window.Presentation.Slides(Index).SlideID)
            Window.Selection.Unselect()
        End Sub

        ''' <summary>The slide shown (the first one when none was chosen).</summary>
        Public ReadOnly Property Slide As Slide
            Get
                Dim p As Presentation = Window.Presentation
                If p.Slides.Count = 0 Then Throw New COMException("View.Slide : the presentation has no slide.")
                Dim id As Integer = GetValue(Of Integer)("SlideID")
                For Each s As Slide In p.Slides
                    If s.SlideID = id Then Return s
                Next
                Return p.Slides(1)
            End Get
        End Property

        Public Property Zoom As Integer
            Get
                Return GetValue(Of Integer)("Zoom", 100)
            End Get
            Set(ByVal value As Integer)
                SetValue("Zoom", value)
            End Set
        End Property

        Public Property ZoomToFit As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("ZoomToFit", MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("ZoomToFit", value)
            End Set
        End Property

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return Window.Presentation.PrintOptions
            End Get
        End Property

    End Class

    ''' <summary>What is selected in a window: slides, shapes or text.</summary>
    Public Class Selection
        Inherits Node

        Friend pioShapes As New List(Of Shape)
        Friend pioText As TextRange
        Friend pioSlides As New List(Of Slide)

        Public ReadOnly Property Type As PpSelectionType
            Get
                If pioText IsNot Nothing Then Return PpSelectionType.ppSelectionText
                If pioShapes.Count > 0 Then Return PpSelectionType.ppSelectionShapes
                If pioSlides.Count > 0 Then Return PpSelectionType.ppSelectionSlides
                Return PpSelectionType.ppSelectionNone
            End Get
        End Property

        ''' <summary>The selected slides, else the slide the window shows.</summary>
        Public ReadOnly Property SlideRange As SlideRange
            Get
                Dim r As New SlideRange()
                If pioSlides.Count > 0 Then
                    r.pioSlides.AddRange(pioSlides)
                Else
                    r.pioSlides.Add(CType(pioParent, DocumentWindow).View.Slide)
                End If
                Return r
            End Get
        End Property

        Public ReadOnly Property ShapeRange As ShapeRange
            Get
                If pioShapes.Count = 0 AndAlso pioText Is Nothing Then Throw New COMException("Selection.ShapeRange : Nothing appropriate is currently selected.")
                Return New ShapeRange(If(pioShapes.Count > 0, pioShapes.ToArray(), {pioText.Shape}))
            End Get
        End Property

        Public ReadOnly Property TextRange As TextRange
            Get
                If pioText Is Nothing Then Throw New COMException("Selection.TextRange : Nothing appropriate is currently selected.")
                Return pioText
            End Get
        End Property

        Public Sub Unselect()
            pioShapes.Clear()
            pioSlides.Clear()
            pioText = Nothing
        End Sub
    End Class

    Public Class SlideShowWindows
        Implements IEnumerable

        Private ReadOnly pioApp As Application

        Friend Sub New(ByVal app As Application)
            pioApp = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioApp.pioSlideShows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As SlideShowWindow
            Get
                Return pioApp.pioSlideShows(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioApp.pioSlideShows.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class SlideShowWindow
        Private ReadOnly pioPresentation As Presentation
        Private ReadOnly pioView As SlideShowView

        Friend Sub New(ByVal p As Presentation, ByVal first As Integer)
            pioPresentation = p
            pioView = New SlideShowView(Me, first)
        End Sub

        Public ReadOnly Property Presentation As Presentation
            Get
                Return pioPresentation
            End Get
        End Property

        Public ReadOnly Property View As SlideShowView
            Get
                Return pioView
            End Get
        End Property
    End Class

    Public Class SlideShowView
        Private ReadOnly pioWindow As SlideShowWindow
        Private pioPosition As Integer
        Private pioState As PpSlideShowState = PpSlideShowState.ppSlideShowRunning

        Friend Sub New(ByVal w As SlideShowWindow, ByVal first As Integer)
            pioWindow = w
            pioPosition = first
        End Sub

        Public ReadOnly Property CurrentShowPosition As Integer
            Get
                Return pioPosition
            End Get
        End Property

        Public ReadOnly Property Slide As Slide
            Get
                Return pioWindow.Presentation.Slides(pioPosition)
            End Get
        End Property

        Public Property State As PpSlideShowState
            Get
                Return pioState
            End Get
            Set(ByVal value As PpSlideShowState)
                pioState = value
            End Set
        End Property

        ''' <summary>
        ''' Only the index is stored, with no range check, and ResetSlide is ignored; in PowerPoint,
        ''' ResetSlide decides whether the slide's animations start over when the show returns to
        ''' it.
        ''' </summary>
        Public Sub GotoSlide(ByVal Index As Integer, Optional ByVal ResetSlide As MsoTriState = MsoTriState.msoTrue)
            pioPosition = Index
        End Sub

        Public Sub [Next]()
            If pioPosition < pioWindow.Presentation.Slides.Count Then pioPosition += 1 Else [Exit]()
        End Sub

        Public Sub [Exit]()
            pioWindow.Presentation.Application.pioSlideShows.Remove(pioWindow)
        End Sub
    End Class

    Public Class SlideShowSettings
        Inherits Node

        Public Property StartingSlide As Integer
            Get
                Return GetValue(Of Integer)("StartingSlide", 1)
            End Get
            Set(ByVal value As Integer)
                SetValue("StartingSlide", value)
            End Set
        End Property

        Public Property EndingSlide As Integer
            Get
                Return GetValue(Of Integer)("EndingSlide", CType(pioParent, Presentation).Slides.Count)
            End Get
            Set(ByVal value As Integer)
                SetValue("EndingSlide", value)
            End Set
        End Property

        Public Property RangeType As PpSlideShowRangeType
            Get
                Return GetValue(Of PpSlideShowRangeType)("RangeType", PpSlideShowRangeType.ppShowAll)
            End Get
            Set(ByVal value As PpSlideShowRangeType)
                SetValue("RangeType", value)
            End Set
        End Property

        Public Property AdvanceMode As PpSlideShowAdvanceMode
            Get
                Return GetValue(Of PpSlideShowAdvanceMode)("AdvanceMode", PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings)
            End Get
            Set(ByVal value As PpSlideShowAdvanceMode)
                SetValue("AdvanceMode", value)
            End Set
        End Property

        Public Property ShowWithAnimation As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("ShowWithAnimation", MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("ShowWithAnimation", value)
            End Set
        End Property

        Public ReadOnly Property PointerColor As ColorFormat
            Get
                Return New ColorFormat(Part(Of TextFormat)("PointerColor"), "")
            End Get
        End Property

        Public ReadOnly Property NamedSlideShows As NamedSlideShows
            Get
                Return New NamedSlideShows(Me)
            End Get
        End Property

        ''' <summary>Starts the slide show on its first slide.</summary>
        Public Function Run() As SlideShowWindow
            Dim p As Presentation = CType(pioParent, Presentation)
            ' Only the slide-range setting changes the first slide. EndingSlide and named slide
            ' shows play no part, so Next runs the show on to the last slide of the presentation,
            ' whereas PowerPoint limits the show to the chosen range or named show.
            Dim w As New SlideShowWindow(p, If(RangeType = PpSlideShowRangeType.ppShowSlideRange, StartingSlide, 1))
            p.Application.pioSlideShows.Add(w)
            Return w
        End Function
    End Class

    Public Class NamedSlideShows
        Inherits NodeList(Of NamedSlideShow)

        Friend Sub New(ByVal s As SlideShowSettings)
            MyBase.New(s, "NamedSlideShows")
        End Sub

        Public Function Add(ByVal Name As String, ByVal safeArrayOfSlideIDs As Object) As NamedSlideShow
            Dim n As NamedSlideShow = pioOwner.AddChild(Of NamedSlideShow)("NamedSlideShows")
            n.Init(Name, CType(safeArrayOfSlideIDs, Array))
            Return n
        End Function
    End Class

    Public Class NamedSlideShow
        Inherits Node

        Friend Sub Init(ByVal name As String, ByVal ids As Array)
            SetValue("Name", name)
            SetValue("SlideIDs", String.Join(",", ids.Cast(Of Object).Select(Function(o) CInt(o).ToString())))
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
        End Property

        Public ReadOnly Property SlideIDs As Object
            Get
                Dim s As String = GetValue(Of String)("SlideIDs", "")
                Return If(s = "", New Integer() {}, s.Split(","c).Select(Function(x) CInt(x)).ToArray())
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return CType(SlideIDs, Integer()).Length
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("NamedSlideShows").Remove(Me)
        End Sub
    End Class

    Public Class PrintOptions
        Inherits Node

        Public Property OutputType As PpPrintOutputType
            Get
                Return GetValue(Of PpPrintOutputType)("OutputType", PpPrintOutputType.ppPrintOutputSlides)
            End Get
            Set(ByVal value As PpPrintOutputType)
                SetValue("OutputType", value)
            End Set
        End Property

        Public Property RangeType As PpPrintRangeType
            Get
                Return GetValue(Of PpPrintRangeType)("RangeType", PpPrintRangeType.ppPrintAll)
            End Get
            Set(ByVal value As PpPrintRangeType)
                SetValue("RangeType", value)
            End Set
        End Property

    End Class

End Namespace
