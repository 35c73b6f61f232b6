' Runs one graded PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, and each phase returns at once when a ready state is not Ok. The early
' phases save the user's options, copy the exercise file into the working folder, open it, tag two
' shapes on slide 1 and save. PreTest validates the file, and Test scores the slide 1 animations
' as 0 or 100. Fields carry state from phase to phase: options from PreInit, the presentation from
' Init, shape states from PreTest, and view flags that let the interface be restored.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin

Friend Class AU2x6517

    Inherits AssignedUnitModel


#Region " Constructeur "

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Options captured by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them to the restore calls, so
    ''' PreInit must run first on the same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Only TagShapeOk in PreTest receives this field. Test then reads its ShapeIndex to find the
    ''' JALRALOR1 shape on slide 1, so Test depends on PreTest having passed. TestComplete resets
    ''' it.
    ''' </summary>
    Private shapeStateJALRALOR1 As AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Same role for JALRALOR2. Its ShapeIndex tells Test which shape's text the Fly and Wave
    ''' effects must be named after.
    ''' </summary>
    Private shapeStateJALRALOR2 As AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Opened in Init and handed to GetPresentation in PreTest. It is read by Test and both
    ''' helpers, and cleared in the TestComplete Finally block on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Animation tab element handed to HasNumberAnimationsVisible. The Finally blocks of PreTest
    ''' and Test call Select on it to put the tab back.
    ''' </summary>
    Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    ''' <summary>
    ''' Set in PreTest when HasNumberAnimationsVisible returns True. It gates the interface rollback
    ''' in both PreTest and Test.
    ''' </summary>
    Private isInitialViewModified As Boolean = False 'True if modification of user interface
    ''' <summary>
    ''' Pane visibility from before PreTest changed the view. Rollback writes it back to the "Custom
    ''' Animation" command bar.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    ''' <summary>
    ''' Whether the animation tab was selected before PreTest. Rollback re-selects the tab only when
    ''' this is True.
    ''' </summary>
    Private isTabAnimationSelected As Boolean = False

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths. The getter casts with CType, so it throws if
    ''' pioPaths holds another type, and the setter writes straight back into the base field.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Overridable method "

#Region " PreInit "


    ''' <summary>
    ''' Executing tasks prior to initialization
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every exit below, whether an early return, a rethrow or a normal return, calls FinTrace
        ' so that each DebutTrace is matched.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Verify that the application is installed
            Dim readyState As Base.AssignedUnit.ReadyState
            ' The checks run in order and the first non-Ok state is returned as it is, which skips
            ' MyBase.PreInit. Later checks assume the application is installed.
            readyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Verify that no dialog box is open
            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Tasks to carry out before AU start
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths, Nothing)

            'save User's application : Options
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Executing common tasks prior to initialization 	
            readyState = My.Component.PreInit.FinalTasks(Resources)
            ' FinalTasks runs after the options were saved, so a failure here returns with
            ' userParameters already filled.
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

        Catch err As Exceptions.WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any exception other than WindowsApplicationException is wrapped with this phase's
            ' number from enuExceptionNumber and traced. A WindowsApplicationException is rethrown
            ' untouched so its own number is kept. Every method below repeats this pattern.
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_PreInit_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wEx

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when all three ready states were Ok. The base class then gives the final
        ' state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Creates the working copy of the exercise file and opens it in PowerPoint. It needs
    ''' userParameters from PreInit and leaves presentation set for the later phases.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState


        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim aFoldersInfo As Base.Component.FolderInfos
        Dim aFileInfos As Base.Component.FileInfos

        Try

            Dim readystate As Base.AssignedUnit.ReadyState

            'Launching Powerpoint
            readystate = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' If PowerPoint could not be launched, the method returns before copying, so no
            ' working file is created.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readystate
            End If

            'Copy files from Template folder into Working folder of student 
            aFoldersInfo = New Base.Component.FolderInfos
            aFoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            aFoldersInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' One file pair, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1, is copied from SourceFilePath into the student's working
            ' folder. The destination name is used again below to open the file and in PreTest to
            ' find it.
            aFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            aFoldersInfo.FileInfosList.Add(aFileInfos)
            Base.Component.FileSystem.FileCopy(aFoldersInfo, False)

            My.Component.ApplicationManager.Application.Activate()

            'Open Powerpoint file
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

            ' Open was called with ReadOnly and Untitled both msoFalse, so the file is editable
            ' and keeps its name. The active window is maximized only when Open returned a
            ' presentation.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Called once the file is open and before FinalTasks, with the options captured in
            ' PreInit.
            My.Component.Init.SaveParamPresentation(userParameters)

            'Executing common tasks after initialization AU
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch err As Exceptions.WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_Init_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wEx

        Finally
            ' The locals are released in Finally, so they are cleared on success and on both
            ' exception paths.
            aFoldersInfo = Nothing
            aFileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Prepares the opened presentation: passes it to CommonTasks, shows slide 1 in normal view,
    ''' tags shapes on slide 1 and saves.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Tasks to perform before initialization completion
            My.Component.InitComplete.CommonTasks(presentation)

            'Navigate to a specific Slide
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'tag JALRALOR1 and JALRALOR2 sur DimensionShape
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'save
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tasks to perform before AU ends
            Dim readystate As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The ActiveSlide, TagShapes and FileSave steps above run without any check. FileSave
            ' stores the tags just written into the working file, which PreTest later checks with
            ' TagOk and TagShapeOk.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readystate
            End If

        Catch err As Exceptions.WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_InitComplete_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wEx

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Validates the student's file before grading. It also records the JALRALOR1 and JALRALOR2
    ''' shape states that Test reads.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' The default is overwritten by HasNumberAnimationsVisible before it is used. If an
        ' earlier check returns first, isInitialViewModified keeps whatever value it already had.
        Dim bAnimationsVisible As Boolean = True 'default value
        ' Becomes True only after every check has passed. While it is False, the Finally block
        ' undoes interface changes; on success they are left for Test's Finally block.
        Dim bPresentationClosed As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tasks for PreTest on every file
            Dim readystate As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Activation of the main window (here PowerPoint)
            My.Component.ApplicationManager.Activate(False)

            'Open students Powerpoint 	

            readystate = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives the stored presentation and the working file name. Any
            ' non-Ok state ends PreTest here, before the view is touched.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' Receives the tab element and both view flags and may change the animation view. A
            ' True result records that the initial view was changed, so the rollback has something
            ' to undo.
            bAnimationsVisible = My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, presentation, tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected)
            'set flag
            If bAnimationsVisible = True Then
                Me.isInitialViewModified = True
            End If

            'Verify that the presentation is the active window
            readystate = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return readystate
            End If

            '--- Controls concerning the presentation 
            'Verify that the tag has been well made on the presentation
            readystate = My.Component.PreTest.TagOk(Resources, presentation)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Control of number slides expected
            readystate = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            ' SlidesOk is given the count 8, so a presentation with slides added or removed stops
            ' here.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            '--- Controls concerning shape JALRALOR1 
            'Verify that the tag has been well made on the shape
            readystate = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR1", Me.shapeStateJALRALOR1, True)
            ' TagShapeOk is given the JALRALOR1 field for slide 1. After this call, Test relies on
            ' that field's ShapeIndex.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            '--- Controls concerning shape JALRALOR2 
            'Verify that the tag has been well made on the shape
            readystate = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR2", Me.shapeStateJALRALOR2, True)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Verify that the animations are visible
            readystate = My.Component.PreTest.AnimationVisibleOk(Me.Resources, Me.presentation)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            '--- Final tasks
            readystate = My.Component.PreTest.FinalTasks(Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' Reached only when FinalTasks was Ok. The rollback below is then skipped and the
            ' changed view stays in place for Test.
            bPresentationClosed = True

        Catch err As Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_PreTest_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wEx

        Finally
            'rollback for user's interface
            If (bPresentationClosed = False) And (Me.isInitialViewModified = True) Then
                'select Animation Tab
                If Me.isTabAnimationSelected = True Then
                    ' Re-selects the saved tab element through UI Automation's
                    ' SelectionItemPattern.
                    CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                End If
                'close animation pane if necessary
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades slide 1 in four stages, and the first failing stage scores 0 with its own message
    ''' key, A to D. Every scoring path returns an Ok ready state, because the grade travels in
    ''' result and not in the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' Shape indexes, effect indexes and delays all start at 0. A delay that is never found
        ' stays 0, which is also the expected title delay, so a missing title effect does not fail
        ' the delay stage.
        Dim iIndexTitle As Integer = 0
        Dim iIndexSubtitle As Integer = 0
        Dim iIndexBrusque As Integer = 0
        Dim iIndexWave As Integer = 0
        Dim iDelayTitle As Single = 0
        Dim iDelayBrusque As Single = 0
        Dim iDelayWave As Single = 0

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        'Init result
        result = New Interfaces.AssignedUnit.Result

        Try
            'Retrieval of animation's index

            iIndexTitle = Me.shapeStateJALRALOR1.ShapeIndex
            iIndexSubtitle = Me.shapeStateJALRALOR2.ShapeIndex

            '---------------------------------------------
            'Control of number animations
            If presentation.Slides.Item(1).TimeLine.MainSequence.Count <> 3 Then
                ' Exactly three main-sequence effects on slide 1 are required. Any other count,
                ' such as two or four, ends with message A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '----------------------------------------------
            'Control of Object animations

            If Not CheckAnimObject(Me.presentation, iIndexTitle, iIndexSubtitle, iIndexBrusque, iIndexWave) Then
                ' Besides its result, CheckAnimObject fills iIndexBrusque and iIndexWave, which
                ' the next stage checks.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: with effects [title, subtitle Fly, subtitle Wave], the first effect's name
            ' equals the JALRALOR1 text, iIndexBrusque is 2 and iIndexWave is 3, so this stage
            ' passes. With Wave before Fly the indexes are 3 and 2, giving message C. Text is
            ' compared lowercased and trimmed, and Or evaluates all three parts.
            If presentation.Slides.Item(1).TimeLine.MainSequence.Item(1).DisplayName.ToString.ToLower.Trim <> presentation.Slides.Item(1).Shapes.Item(iIndexTitle).TextFrame2.TextRange.Text.ToLower.Trim Or iIndexBrusque <> 2 Or iIndexWave <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------


            RecupTimeAnimObject(Me.presentation, iDelayTitle, iDelayBrusque, iDelayWave)
            ' Delays are found by the Identite shape tag, not by name. Title must be 0, Fly 0.5
            ' and Wave 1, compared exactly as Single values, so a Fly delay of 0.4 or 0.6 gives
            ' message D.
            If iDelayTitle <> 0 Or iDelayBrusque <> 0.5 Or iDelayWave <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when all four stages passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            '--- End of tests ----

        Catch err As Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_Test_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wEx

        Finally
            'rollback for user's interface
            If Me.isInitialViewModified = True Then
                'select Animation Tab
                If Me.isTabAnimationSelected = True Then
                    ' This rollback runs on every exit from Test, including the scoring returns
                    ' and exceptions, whenever PreTest left the view changed.
                    CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                End If
                'close animation pane if necessary
                My.Component.ApplicationManager.Application.CommandBars.Item(CType("Custom Animation", Object)).Visible = Me.isAnimationPaneVisible
            End If
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The grade lives in result, and this state is Ok on every path that does not throw.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Closes the working file and the other open files, restores options and quits PowerPoint. It
    ''' returns the first non-Ok state it meets.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim aReadyState As Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Tasks for AU with 1 presentation to close
            'Start with tasks for working file

            aReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Verify that no dialog box is open
            If aReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None is the one non-Ok state that first closes all files in the working and
                ' template folders. Every branch of this block restores the application options
                ' before returning.
                If aReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'A dialog box has appeared and a closure was requested, we must therefore close all the opened files with a SaveChanges = No
                    Dim aReactionRestoreFiles As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' If closing those files fails, their own state is returned in place of the
                    ' CommonTasks state.
                    If aReactionRestoreFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return aReactionRestoreFiles
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReadyState
            End If

            '--- Close working file ---
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' Presentation settings are restored before the working file, index 1, is closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Tasks to restore initial state
            aReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the application options are restored and before
            ' PowerPoint is quit.
            If aReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReadyState
            End If

            ' Application options are restored only after the working file and the other files are
            ' closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Close the files which are opened in the Working folder
            aReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If aReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReadyState
            End If

            'Quit Powerpoint Application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tasks for every AU
            aReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If aReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReadyState
            End If

        Catch err As Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_TestComplete_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wEx

        Finally
            'init variables 
            presentation = Nothing
            ' The Finally block clears the presentation and both shape states on every exit, so
            ' Test cannot use them again until Init and PreTest run again.
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region " Local method "


    ''' <summary>
    ''' Control of Object animations 
    ''' </summary>
    ''' <param name="presentation"></param>
    ''' <param name="iNumTitle"></param>
    ''' <param name="iNumSubtitle"></param>
    ''' <param name="iIndexBrusque"></param>
    ''' <param name="iIndexWave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckAnimObject(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumTitle As Integer, ByVal iNumSubtitle As Integer, ByRef iIndexBrusque As Integer, ByRef iIndexWave As Integer) As Boolean

        ' Each flag is set when a matching Fly or Wave effect is found. Both must be True for the
        ' method to return True.
        Dim bboolBrusque As Boolean = False
        Dim bboolWave As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try
            'Control Object JALRALOR1
            Dim eEffectEntry As Microsoft.Office.Interop.PowerPoint.AnimationSettings = presentation.Slides.Item(1).Shapes.Item(iNumTitle).AnimationSettings
            ' Checks the title shape's AnimationSettings, not its timeline entry: split vertical
            ' in, all text levels, not reversed, by paragraph, no sound and no after effect. And
            ' does not short-circuit, so every property is read even after one fails.
            If Not (eEffectEntry.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectSplitVerticalIn And eEffectEntry.TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels And _
                eEffectEntry.AnimateTextInReverse = False And eEffectEntry.TextUnitEffect = Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph And _
                eEffectEntry.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone And _
                eEffectEntry.AfterEffect = Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing) Then

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If

            'release memory
            eEffectEntry = Nothing

            'Control Object JALRALOR2
            For itemp As Integer = 1 To presentation.Slides.Item(1).TimeLine.MainSequence.Count
                ' Only effects whose display name equals the JALRALOR2 shape text (lowercased and
                ' trimmed) are classified. Other effects, such as the title's, are skipped.
                If presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).DisplayName.ToString.ToLower.Trim = presentation.Slides.Item(1).Shapes.Item(iNumSubtitle).TextFrame2.TextRange.Text.ToLower.Trim Then

                    ' Fly records its position as iIndexBrusque and Wave as iIndexWave, and any
                    ' other effect type on this shape fails at once. If one type appears twice,
                    ' the later position overwrites the earlier one.
                    Select Case presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).EffectType
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            iIndexBrusque = itemp
                            bboolBrusque = True
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            iIndexWave = itemp
                            bboolWave = True
                        Case Else 'there is another animation 
                            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False
                    End Select

                End If
            Next


            ' Both types must have been seen. For example, a sequence with only a subtitle Fly
            ' fails here.
            If bboolBrusque = False Or bboolWave = False Then
                'there is another animation 
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")
            Return True


        Catch err As Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw
        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_CheckAnimObject_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw wEx
        End Try

    End Function


    ''' <summary>
    ''' Get the value of the delay of each animation
    ''' </summary>
    ''' <param name="presentation"></param>
    ''' <param name="iDelayTitle"></param>
    ''' <param name="iDelayBrusque"></param>
    ''' <param name="iDelayWave"></param>
    ''' <remarks></remarks>
    Private Sub RecupTimeAnimObject(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef iDelayTitle As Single, ByRef iDelayBrusque As Single, ByRef iDelayWave As Single)

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")

        Try
            ' Walks the whole main sequence of slide 1 and reads the Identite tag of each effect's
            ' shape.
            For itemp As Integer = 1 To presentation.Slides.Item(1).TimeLine.MainSequence.Count
                Dim vIdentity As String = presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).Shape.Tags.Item("Identite")
                ' A JALRALOR1 effect gives the title delay, and a JALRALOR2 effect gives the Fly
                ' or Wave delay according to its type. Other tags and other types leave the
                ' outputs unchanged, and a later match overwrites an earlier one.
                Select Case vIdentity
                    Case "JALRALOR1"
                        iDelayTitle = presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).Timing.TriggerDelayTime
                    Case "JALRALOR2"
                        Select Case presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).EffectType
                            Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                                iDelayBrusque = presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).Timing.TriggerDelayTime
                            Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                                iDelayWave = presentation.Slides.Item(1).TimeLine.MainSequence.Item(itemp).Timing.TriggerDelayTime
                        End Select
                End Select

            Next
        Catch err As Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw
        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6517_RecupTimeAnimObject_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw wEx
        End Try

        ' Reached only when no exception occurred. Any output whose effect was not found keeps the
        ' value the caller passed in.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")

    End Sub

#End Region


#Region "Enumeration"
    ''' <summary>
    ''' List of exceptionNumber
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase and each helper has its own code, which becomes ErrorNumber when an exception
        ''' other than WindowsApplicationException is wrapped.
        ''' </summary>
        AU2x6517_PreInit_Error = 22493000
        AU2x6517_Init_Error = 22493001
        AU2x6517_InitComplete_Error = 22493002
        AU2x6517_PreTest_Error = 22493003
        AU2x6517_Test_Error = 22493004
        AU2x6517_TestComplete_Error = 22493005
        AU2x6517_CheckAnimObject_Error = 22493006
        AU2x6517_RecupTimeAnimObject_Error = 22493007

    End Enum

#End Region


End Class
