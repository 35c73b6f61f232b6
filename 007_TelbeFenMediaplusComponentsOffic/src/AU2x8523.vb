' Drives one PowerPoint exercise through a fixed sequence of phases: preparing the application,
' copying and opening a working presentation, checking it is ready, grading its slide show
' settings, then restoring settings and closing files. The phases share state held in fields. The
' user parameters captured in PreInit are reused by Init and TestComplete. The presentation opened
' in Init is read by PreTest and Test and cleared by TestComplete. The animation pane state
' recorded in PreTest is put back in the Finally blocks of PreTest and Test. Every phase returns
' early with the first non-Ok ReadyState and wraps unexpected exceptions with a phase-specific
' error number.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.ErrorManager
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Each overridden phase calls the matching MyBase method only after all its own steps report Ok;
''' an early return skips the base call.
''' </summary>
Friend Class AU2x8523
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to Init and TestComplete, so PreInit
    ''' must run before either of them.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by openFile in Init and may still be Nothing if opening failed; TestComplete resets it
    ''' to Nothing in its Finally block whatever the outcome.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Together with the three flags below, this is passed to HasNumberAnimationsVisible in
    ''' PreTest; the Finally blocks of PreTest and Test read it to reselect the tab and reset the
    ''' "Custom Animation" pane.
    ''' </summary>
    Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False

#End Region

    ''' <summary>
    ''' Typed view over the base field pioPaths; the CType cast throws InvalidCastException if
    ''' pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region " enuExceptionNumber "

    ''' <summary>
    ''' Contient les numéros des Exceptions levées depuis ce module 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Int32
        'AU2x8523
        AU2x8523_preinit_error = 74532070
        ''' <summary>
        ''' Numbers rise by one per phase in call order, so the ErrorNumber on a wrapped exception
        ''' shows which phase failed.
        ''' </summary>
        AU2x8523_init_error = 74532071
        AU2x8523_initcomplete_error = 74532072
        AU2x8523_pretest_error = 74532073
        AU2x8523_test_error = 74532074
        AU2x8523_testcomplete_error = 74532075
    End Enum
#End Region

#Region " preinit "

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and stops at the first one that is not Ok,
    ''' returning that ReadyState so the caller sees which check failed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try
            ' The application must be installed before anything else is checked; a non-Ok result
            ' is returned as-is after closing the trace.
            Dim resultPreInit As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not resultPreInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return resultPreInit
            End If

            ' Dialog boxes are checked only once the application is known to be installed.
            resultPreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not resultPreInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return resultPreInit
            End If

            ' common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'user parameters 
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' userParameters has already been saved at this point, so an early return here still
            ' leaves it set for the later restore in TestComplete.
            resultPreInit = My.Component.PreInit.FinalTasks(Me.Resources)
            If Not resultPreInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return resultPreInit
            End If

        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown untouched,
            ' keeping the ErrorNumber set by the helper instead of replacing it with this phase's
            ' number.
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the preinit error number and traced before being
            ' thrown, so callers only ever receive WindowsApplicationException from this phase.
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_preinit_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw WAEx
        End Try
        ' Only reached when every check returned Ok; the trace is closed before the base
        ' implementation decides the final ReadyState.
        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " init "

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy, and only then records
    ''' presentation settings, because SaveParamPresentation and FinalTasks need the opened file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release it on every exit path.
        Dim FileInfosSourceDestination As Plugin.Base.Component.FileInfos
        Try
            'common tasks
            Dim resultInit As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' If the common tasks fail, nothing is copied or opened and that ReadyState is
            ' returned.
            If Not resultInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
                Return resultInit
            End If

            'copy files
            Dim FolderInfosSourceDestination As New Plugin.Base.Component.FolderInfos
            ' Source and destination folders come from Paths, and the working folder depends on
            ' Resources, so both must be set before Init.
            With FolderInfosSourceDestination
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With
            ' Exactly one file pair is copied, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1; openFile below is given the destination key, so it opens the
            ' copy, not the source.
            FileInfosSourceDestination = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosSourceDestination.FileInfosList.Add(FileInfosSourceDestination)
            Plugin.Base.Component.FileSystem.FileCopy(FolderInfosSourceDestination, False)

            ' The application is activated before the copy is opened.
            My.Component.ApplicationManager.Application.Activate()

            'open the work file
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            ' Maximizing is skipped when openFile returned Nothing, but the steps after it still
            ' run with a Nothing presentation.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'user parameters 
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'final tasks 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_init_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw WAEx
        Finally
            ' Cleared in Finally so the reference is dropped on success, early return and
            ' exception alike.
            FileInfosSourceDestination = Nothing
        End Try

        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " initcomplete "

    ''' <summary>
    ''' Sets the opened presentation to normal view on slide 1 and saves it through the ribbon
    ''' command, so the working file on disk starts from that view before testing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try
            'common tasks
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'normal view
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'save 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'final tasks
            Dim resultInitComplete As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only the final tasks can end this phase early; a failure in the earlier steps
            ' surfaces as an exception.
            If Not resultInitComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return resultInitComplete
            End If

        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_initcomplete_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw WAEx
        End Try

        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " pretest "

    ''' <summary>
    ''' Validates the presentation before grading and records whether the animation view was
    ''' changed, so that the view can be restored if the phase does not finish.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim resultPreTest As AssignedUnit.ReadyState
        ' Stays False on every early return and exception; it becomes True only after the last
        ' check passes.
        Dim pretestOk As Boolean = False
        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            ' common tasks
            resultPreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            ' The application is activated before the presentation is fetched and inspected.
            My.Component.ApplicationManager.Activate(False)

            'get presentation
            resultPreTest = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives the current presentation field and the destination file
            ' name, so it can find the working copy opened in Init.
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Has number animations visible
            If My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected) Then
                ' When the check returns True, the view is marked as changed so the Finally blocks
                ' restore the tab selection and pane visibility held in the fields passed to it.
                Me.isInitialViewModified = True
            End If

            'presentation active
            resultPreTest = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            ' The remaining checks (active, tag, slides, final tasks) run only on a presentation
            ' that passed the earlier steps, and each stops the phase on its first non-Ok result.
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'tag
            resultPreTest = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'slides
            resultPreTest = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'final tasks 
            resultPreTest = My.Component.PreTest.FinalTasks(Me.Resources)
            If Not resultPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            ' Reached only after all five checks returned Ok; from here the view restore is left
            ' to the Finally in Test.
            pretestOk = True

        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_pretest_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw WAEx
        Finally
            ' Example: if TagOk returns non-Ok after the animation view was changed, pretestOk is
            ' False and isInitialViewModified is True, so the tab is reselected and the pane
            ' visibility reset before the early return completes.
            If pretestOk = False And Me.isInitialViewModified Then
                ' The tab is reselected only if it was selected when recorded; the pane visibility
                ' is always set back to its recorded value.
                If Me.isTabAnimationSelected Then CType(Me.tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If
        End Try

        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " test "

    ''' <summary>
    ''' Grades the slide show settings by checking a fixed chain of conditions in order; the first
    ''' condition that holds sets score 0 and its message key. Every graded outcome returns Ok,
    ''' because the grade itself is carried in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' Result is replaced with a new object before the Try, so the caller gets a fresh instance
        ' even if grading throws.
        result = New Plugin.Interfaces.AssignedUnit.Result
        Try
            ' A named custom show is rejected first, before the slide range is looked at.
            If Me.presentation.SlideShowSettings.RangeType = Microsoft.Office.Interop.PowerPoint.PpSlideShowRangeType.ppShowNamedSlideShow Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Me.presentation.SlideShowSettings.RangeType = Microsoft.Office.Interop.PowerPoint.PpSlideShowRangeType.ppShowAll Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not Me.presentation.SlideShowSettings.EndingSlide = 4 Or Not Me.presentation.SlideShowSettings.StartingSlide = 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                Dim i As Integer
                ' Slides 1 to 4 inside the accepted range are checked in order; the first hidden
                ' one ends grading with Html_Response_D.
                For i = 1 To 4 Step 1
                    If Me.presentation.Slides(i).SlideShowTransition.Hidden = Microsoft.Office.Core.MsoTriState.msoTrue Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next i
                ' Full marks only when no branch above returned early.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_test_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw WAEx
        Finally
            ' Runs on every exit, including graded early returns, so the view changed during
            ' PreTest is always restored after grading.
            If Me.isInitialViewModified Then
                If Me.isTabAnimationSelected Then CType(Me.tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If
        End Try
        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns Ok directly and does not call MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " testcomplete "

    ''' <summary>
    ''' Restores presentation and application parameters and closes the working file and other open
    ''' files. The order matters: presentation settings are restored before the working file is
    ''' closed, and application settings are restored before the folders are swept.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            'tasks before other File management
            Dim resultTestComplete As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok common result ends the phase, but application parameters are restored first
            ' on both the None path and the other non-Ok paths.
            If Not resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' A None result still triggers closing every file in the working and template
                    ' folders; if that close fails, its own ReadyState is returned instead of the
                    ' common one.
                    Dim resultCloseFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not resultCloseFiles.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return resultCloseFiles
                    End If

                End If

                ' Reached for non-Ok results other than None, and for None once the folder close
                ' succeeded; the original common ReadyState is returned.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return resultTestComplete

            End If

            'restore parameters  
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'close work file 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'close other files
            resultTestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Other open files must close before application parameters are restored and the
            ' folders are swept.
            If Not resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return resultTestComplete
            End If

            'restore parameters  
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'close all files in Jalralor Template folder   
            resultTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The folder sweep runs again here on the normal path, after the working file and
            ' other files have already been closed.
            If Not resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return resultTestComplete
            End If

            ' Runs only when every close step above reported Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'final tasks 
            resultTestComplete = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return resultTestComplete
            End If

        Catch WAEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WAEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType().ToString(), ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU2x8523_testcomplete_error
            Trace.TraceError("Error : " & WAEx.ToString())
            Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw WAEx
        Finally
            ' Cleared on every exit so no later phase can use a presentation that may already be
            ' closed.
            Me.presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Initialization "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

End Class
