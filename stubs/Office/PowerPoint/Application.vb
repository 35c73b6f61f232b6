' Stand-in for PowerPoint's application object (Microsoft.Office.Interop.PowerPoint.Application),
' PowerPoint 2013 (15.0) and 2016 (16.0): PowerPoint can't run here. Creating an application starts
' the stand-in PowerPoint process (POWERPNT) for its version; Quit ends it. The running instances
' stay findable in Application.Running, as in Windows' running object table.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>PowerPoint: its presentations, windows and slide shows, and the process it runs in.</summary>
    ''' <summary>The application's interface, as the interop assembly names it.</summary>
    Public Interface _Application
        ReadOnly Property Presentations As Presentations
        ReadOnly Property ActivePresentation As Presentation
        ReadOnly Property ActiveWindow As DocumentWindow
        ReadOnly Property CommandBars As CommandBars
        Sub Activate()
    End Interface

    Public Class Application
        Inherits Node
        Implements ICommandBarsOwner, _Application

        Private Shared ReadOnly pioRunning As New List(Of Application)
        Private ReadOnly pioVersion As String
        Private ReadOnly pioProcess As Process
        Friend pioActive As Presentation
        Friend ReadOnly pioSlideShows As New List(Of SlideShowWindow)

        ''' <summary>The PowerPoint of this machine (OFFICE_VERSION, default 16.0).</summary>
        Public Sub New()
            Me.New(If(Environment.GetEnvironmentVariable("OFFICE_VERSION"), "16.0"))
        End Sub

        Protected Sub New(ByVal version As String)
            pioVersion = version
            pioProcess = StandIn.OfficeProcess.Start("POWERPNT", "PowerPoint", version)
            SyncLock pioRunning
                pioRunning.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>The running PowerPoint instances, oldest first.</summary>
        Public Shared ReadOnly Property Running As Application()
            Get
                SyncLock pioRunning
                    Return pioRunning.ToArray()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return "Microsoft PowerPoint"
            End Get
        End Property

        Public Property Caption As String
            Get
                Return GetValue(Of String)("Caption", If(pioActive Is Nothing, "PowerPoint", pioActive.Name & " - PowerPoint"))
            End Get
            Set(ByVal value As String)
                SetValue("Caption", value)
            End Set
        End Property

        Public ReadOnly Property Path As String
            Get
                Return IO.Path.GetDirectoryName(pioProcess.MainModule.FileName)
            End Get
        End Property

        Public Property Visible As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Visible", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Visible", value)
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

        Public Property Left As Single
            Get
                Return GetValue(Of Single)("Left")
            End Get
            Set(ByVal value As Single)
                SetValue("Left", value)
            End Set
        End Property

        Public Property Top As Single
            Get
                Return GetValue(Of Single)("Top")
            End Get
            Set(ByVal value As Single)
                SetValue("Top", value)
            End Set
        End Property

        Public Property Width As Single
            Get
                ' Width and Height only hand back the stored value, which is 1024 by 768 until it
                ' is set. PowerPoint reports and resizes its real window.
                Return GetValue(Of Single)("Width", 1024)
            End Get
            Set(ByVal value As Single)
                SetValue("Width", value)
            End Set
        End Property

        Public Property Height As Single
            Get
                Return GetValue(Of Single)("Height", 768)
            End Get
            Set(ByVal value As Single)
                SetValue("Height", value)
            End Set
        End Property

        Public ReadOnly Property Presentations As Presentations Implements _Application.Presentations
            Get
                Return New Presentations(Me)
            End Get
        End Property

        ''' <summary>The presentation of the active window; an error when none is open, as PowerPoint answers.</summary>
        Public ReadOnly Property ActivePresentation As Presentation Implements _Application.ActivePresentation
            Get
                If pioActive Is Nothing OrElse Not Children("Presentations").Contains(pioActive) Then
                    Dim l = Children("Presentations")
                    pioActive = If(l.Count = 0, Nothing, CType(l(l.Count - 1), Presentation))
                End If
                If pioActive Is Nothing Then Throw New COMException("Application (unknown member) : Invalid request.  There is no active presentation.")
                Return pioActive
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As DocumentWindow Implements _Application.ActiveWindow
            Get
                Dim w As DocumentWindows = ActivePresentation.Windows
                If w.Count = 0 Then Throw New COMException("Application (unknown member) : Invalid request.  There is no currently active document window.")
                Return w(1)
            End Get
        End Property

        ''' <summary>The document windows of every open presentation.</summary>
        Public ReadOnly Property Windows As DocumentWindows
            Get
                Return New DocumentWindows(Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property SlideShowWindows As SlideShowWindows
            Get
                Return New SlideShowWindows(Me)
            End Get
        End Property

        Public Sub Activate() Implements _Application.Activate
            Visible = MsoTriState.msoTrue
        End Sub

        ''' <summary>Closes every presentation and ends the PowerPoint process.</summary>
        Public Sub Quit()
            For Each p As Presentation In Presentations
                p.Close()
            Next
            pioSlideShows.Clear()
            SyncLock pioRunning
                pioRunning.Remove(Me)
            End SyncLock
            Try
                If Not pioProcess.HasExited Then pioProcess.Kill()
                ' Mono's WaitForExit does not wait for a process that is not its own child.
                Dim deadline As Date = Date.Now.AddSeconds(5)
                Do While Not pioProcess.HasExited AndAlso Date.Now < deadline
                    Threading.Thread.Sleep(50)
                Loop
            Catch ex As InvalidOperationException
            End Try
        End Sub


        ''' <summary>The ribbon's commands: they act on this application (ICommandBarsOwner).</summary>
        Public ReadOnly Property CommandBars As CommandBars Implements _Application.CommandBars
            Get
                If pioCommandBars Is Nothing Then pioCommandBars = New CommandBars(Me)
                Return pioCommandBars
            End Get
        End Property

        Private pioCommandBars As CommandBars

        ''' <summary>
        ''' The caption of the modal dialog box open in PowerPoint (Find, Replace, Options, …), Nothing
        ''' when none is: while one is open, PowerPoint rejects the calls made to its objects.
        ''' </summary>
        Public Property ModalDialog As String

        ''' <summary>Runs a command of the ribbon, by its id (CommandBars.ExecuteMso).</summary>
        Friend Sub ExecuteMso(ByVal idMso As String) Implements ICommandBarsOwner.ExecuteMso
            ' Only the ids listed below do anything here. Any other id is ignored and raises no
            ' error, whereas PowerPoint runs each of its own ribbon commands.
            Select Case idMso
                Case "FileSave"
                    ActivePresentation.Save()
                Case "ViewOutlineViewPowerPoint"
                    ActiveWindow.ViewType = PpViewType.ppViewOutline
                Case "ViewSlideMasterView"
                    ActiveWindow.ViewType = PpViewType.ppViewSlideMaster
                Case "PrintPreviewClose"
                    ActiveWindow.ViewType = PpViewType.ppViewNormal
                Case "FindDialog", "ReplaceDialog", "FileProperties", "SlidesReuseSlides", "FileViewDigitalSignatures", "FileDocumentEncrypt"
                    ' A pane or dialog box that the command shows or hides.
                    If Not pioPressed.Remove(idMso) Then pioPressed.Add(idMso)
                Case "SelectAll"
                    Dim sel As Selection = ActiveWindow.Selection
                    sel.Unselect()
                    sel.pioShapes.AddRange(ActiveWindow.View.Slide.Shapes.Items.Cast(Of Shape))
            End Select
        End Sub

        ''' <summary>
        ''' Every id reads as enabled unless ModalDialog is set. PowerPoint reports each command's
        ''' own enabled state.
        ''' </summary>
        Friend Function GetEnabledMso(ByVal idMso As String) As Boolean Implements ICommandBarsOwner.GetEnabledMso
            Return ModalDialog Is Nothing
        End Function

        ''' <summary>
        ''' An empty body: running a CommandBarControl through this owner does nothing. In Office,
        ''' CommandBarControl.Execute runs the control's action.
        ''' </summary>
        Friend Sub ExecuteControl(ByVal control As CommandBarControl) Implements ICommandBarsOwner.ExecuteControl
        End Sub

        ''' <summary>Whether a toggle command of the ribbon is on (CommandBars.GetPressedMso).</summary>
        Friend Function GetPressedMso(ByVal idMso As String) As Boolean Implements ICommandBarsOwner.GetPressedMso
            Select Case idMso
                Case "ViewOutlineViewPowerPoint"
                    Return ActiveWindow.ViewType = PpViewType.ppViewOutline
                Case Else
                    Return pioPressed.Contains(idMso)
            End Select
        End Function

        Private ReadOnly pioPressed As New HashSet(Of String)
    End Class

    ''' <summary>The creatable PowerPoint application (ProgID PowerPoint.Application).</summary>
    <ComVisible(True), ProgId("PowerPoint.Application")>
    Public Class ApplicationClass
        Inherits Application

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    ''' <summary>PowerPoint 2013.</summary>
    <ComVisible(True), ProgId("PowerPoint.Application.15")>
    Public Class ApplicationClass15
        Inherits ApplicationClass

        Public Sub New()
            MyBase.New("15.0")
        End Sub
    End Class

    ''' <summary>PowerPoint 2016.</summary>
    <ComVisible(True), ProgId("PowerPoint.Application.16")>
    Public Class ApplicationClass16
        Inherits ApplicationClass

        Public Sub New()
            MyBase.New("16.0")
        End Sub
    End Class

    ''' <summary>The open presentations.</summary>
    Public Class Presentations
        Inherits NodeList(Of Presentation)

        Friend Sub New(ByVal app As Application)
            MyBase.New(app, "Presentations")
        End Sub

        Private ReadOnly Property App As Application
            Get
                Return CType(pioOwner, Application)
            End Get
        End Property

        ''' <summary>A new presentation, with no slide.</summary>
        Public Function Add(Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Dim p As Presentation = pioOwner.AddChild(Of Presentation)("Presentations")
            Dim n As Integer = 1
            While Items.Any(Function(x) CType(x, Presentation).Name = "Presentation" & n)
                n += 1
            End While
            p.pioName = "Presentation" & n
            p.SetValue("Created", Date.Now)
            p.Init(WithWindow <> MsoTriState.msoFalse)
            App.pioActive = p
            Return p
        End Function

        ''' <summary>Opens a presentation file: a file the stand-in saved gives back its state; any other file an empty presentation of that name.</summary>
        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Dim full As String = IO.Path.GetFullPath(FileName)
            If Not File.Exists(full) Then Throw New COMException("PowerPoint could not open the file " & FileName & ".")
            Dim p As Presentation = Presentation.Load(full, pioOwner)
            Items.Add(p)
            p.pioName = IO.Path.GetFileName(full)
            p.pioPath = If(Untitled = MsoTriState.msoTrue, "", IO.Path.GetDirectoryName(full))
            p.pioReadOnly = [ReadOnly] = MsoTriState.msoTrue
            p.Init(WithWindow <> MsoTriState.msoFalse)
            App.pioActive = p
            Return p
        End Function

    End Class

End Namespace
