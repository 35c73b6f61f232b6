' Runs one graded PowerPoint exercise through a fixed lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the application and saves user settings. Init
' copies a source presentation into the working folder and opens it, and InitComplete sets the
' starting view and saves. PreTest validates the live state, Test scores the slide show settings,
' and TestComplete restores the settings and closes files. The presentation and userParameters
' fields carry state from phase to phase, so the phases must run in this order, and each phase
' stops at the first ReadyState from a helper that is not Ok.
Imports System.Web
Imports System.Web.UI
Imports TelbeFen.Mediaplus.Components.Office
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Automation
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports Form = System.Windows.Forms
Imports System.ComponentModel

Friend Class AU2x6523
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set only in each phase's generic catch; a WindowsApplicationException raised
    ''' by a helper is rethrown unchanged and keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6523_PreInit_Error = 22493043
        AU2x6523_Init_Error = 22493044
        AU2x6523_InitComplete_Error = 22493045
        AU2x6523_PreTest_Error = 22493046
        AU2x6523_Test_Error = 22493047
        AU2x6523_TestComplete_Error = 22493048
    End Enum
#End Region

#Region "Attributes"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and used by Init and TestComplete. If PreInit
    ''' returns before that call, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Opened in Init, passed to the helpers of InitComplete and PreTest, read by Test, and cleared
    ''' in the Finally of TestComplete.
    ''' </summary>
    Private presentation As PowerPointInterop.Presentation = Nothing

    ' Gestion de la vue initiale (ruban et volet Animation)
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Set to True only in PreTest, when HasNumberAnimationsVisible returns True. Nothing in this
    ''' class resets it, and it tells the Finally blocks of PreTest and Test to put the ribbon tab
    ''' and Animation pane back.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Passed to HasNumberAnimationsVisible with the other view fields. The Finally blocks write it
    ''' back to the "Custom Animation" command bar's Visible property.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    ''' <summary>
    ''' When True, the Finally blocks re-select tabAnimation through UI Automation.
    ''' </summary>
    Private isTabAnimationSelected As Boolean = False

#End Region

#Region "Public properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property
#End Region

#Region "Protected properties"
    ''' <summary>
    ''' Hides the base member with a property backed by the inherited pioPaths field. Every phase
    ''' reads the source, working and template locations from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Runs the installation check and the open-dialog check, then the common setup, the settings
    ''' snapshot and the final checks. It returns the first ReadyState that is not Ok, or the base
    ''' result when all pass.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim returnValue As Base.AssignedUnit.ReadyState

            returnValue = My.Component.PreInit.isApplicationInstalled(Resources)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If

            returnValue = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If

            ' Gets the process name from Resources. Nothing is passed as the last argument.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Must run before Init, which hands userParameters to SaveParamPresentation and
            ' FinalTasks.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            returnValue = My.Component.PreInit.FinalTasks(Resources)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            ' A bare Throw keeps the helper's error number and stack trace intact.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped, with the original kept as the inner exception, so
            ' callers only see WindowsApplicationException.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the exercise file into the working folder and opens that copy, so the source file is
    ''' never edited.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fichierSordest As FileInfos
        Dim dossierCop As FolderInfos
        Try

            Dim returnValue As Base.AssignedUnit.ReadyState

            returnValue = My.Component.Init.CommonTasks(Resources, Paths)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return returnValue
            End If

            'Copie du fichier dans le dossier working
            dossierCop = New FolderInfos

            dossierCop.SourceFolder = Paths.SourceFilePath
            dossierCop.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The destination name from "File_DestinationName_1" is also used to open the file
            ' below and in PreTest to find it again, so all three uses must refer to the same
            ' resource key.
            fichierSordest = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            dossierCop.FileInfosList.Add(fichierSordest)

            Base.Component.FileSystem.FileCopy(dossierCop, False)

            ' Ouverture du support
            My.Component.ApplicationManager.Application.Activate()
            ' In Presentations.Open the three tri-state arguments are ReadOnly false, Untitled
            ' false and WithWindow true, so the copy opens editable, under its own name and in a
            ' visible window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only if Open returned an object. The code relies on
            ' ActiveWindow being the window that was just opened.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open, so the presentation-level settings saved here
            ' belong to the working copy.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx

        Finally

            ' Runs on every exit, including the early return after CommonTasks, when both locals
            ' are still Nothing.
            dossierCop = Nothing

            fichierSordest = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Prepares the opened copy, shows slide 1 in Normal view and saves, so the file on disk
    ''' matches this starting state before any checks run.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 1, True)


            ' Saves through the ribbon's FileSave command, which acts on the active presentation
            ' in the application.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim returnValue As Base.AssignedUnit.ReadyState
            returnValue = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' returnOk turns True only after every check passes. The Finally uses it to restore the view
    ''' only on a failed or thrown path, and leaves a successful path for the Finally of Test to
    ''' restore.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim returnBoolean As Boolean = True
        Dim returnOk As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim returnValue As Base.AssignedUnit.ReadyState

            returnValue = My.Component.PreTest.CommonTasks(Resources)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            My.Component.ApplicationManager.Activate(False)

            returnValue = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            ' A True result marks the view as changed, so the tab selection and Animation pane
            ' state gathered here are restored later.
            returnBoolean = My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
            If returnBoolean Then isInitialViewModified = True

            returnValue = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.TagOk(Resources, presentation)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.FinalTasks(Resources)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnOk = True

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx

        Finally
            ' Example: if HasNumberAnimationsVisible returned True and TagOk then failed, returnOk
            ' is still False, so the tab and pane are restored here. On success they stay changed
            ' until Test finishes.
            If Not returnOk And isInitialViewModified Then
                If isTabAnimationSelected Then
                    ' GetCurrentPattern fetches the tab's SelectionItemPattern, and Select() makes
                    ' it the selected ribbon tab again.
                    Dim selectionPattern As SelectionItemPattern = tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern)
                    selectionPattern.Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' The ReadyState is Ok for every graded outcome and the verdict goes only into result. The
    ''' checks run in order: named show gives C, all slides gives A, a range other than 1 to 4 gives
    ''' B, any hidden slide among 1 to 4 gives D, and anything else scores 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is set before the Try, so the caller's reference is never Nothing, even when an
        ' exception is thrown.
        result = New Interfaces.AssignedUnit.Result

        Try

            If presentation.SlideShowSettings.RangeType = PowerPointInterop.PpSlideShowRangeType.ppShowNamedSlideShow Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Checked before the range, so a show set to all slides gets response A and its
            ' StartingSlide and EndingSlide are never compared.
            If presentation.SlideShowSettings.RangeType = PowerPointInterop.PpSlideShowRangeType.ppShowAll Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Example: a slide range 1 to 4 goes on to the hidden-slide check, while 2 to 4 or 1
            ' to 5 gets response B. Or does not short-circuit, so both properties are always read.
            If presentation.SlideShowSettings.EndingSlide <> 4 Or presentation.SlideShowSettings.StartingSlide <> 1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' Slides are 1-based, so this covers exactly the first four slides of the required
            ' range.
            For i As Integer = 1 To 4

                ' Hidden is cast to MsoTriState and only msoTrue counts as hidden.
                If CType(presentation.Slides(i).SlideShowTransition.Hidden, Microsoft.Office.Core.MsoTriState) = Microsoft.Office.Core.MsoTriState.msoTrue Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")

                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            Next

            ' Reached only when the range is 1 to 4 and none of those slides is hidden.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
            ' Unlike PreTest, this restore does not depend on the outcome. It runs on graded
            ' returns, on success and on exceptions alike.
            If isInitialViewModified Then
                If isTabAnimationSelected Then
                    Dim selectionPattern As SelectionItemPattern = tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern)
                    selectionPattern.Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Returns Ok directly and does not call the base Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' On a non-Ok CommonTasks result it restores the application settings and returns. If that
    ''' result is None, it first closes the files in the working and template folders and returns
    ''' their close result if that failed. Otherwise it restores settings, closes the files, quits
    ''' the application for hidden presentations and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            Dim returnValue As Base.AssignedUnit.ReadyState

            returnValue = My.Component.TestComplete.CommonTasks(Resources)

            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Example: CommonTasks returns None and closing fails, so the settings are
                    ' restored and closeValue, not the None result, goes back to the caller.
                    Dim closeValue As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    If Not closeValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeValue
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Application settings are restored only after the other files have closed with an Ok
            ' result.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Runs after every file in the working and template folders has closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            returnValue = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not returnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6523_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        Finally
            ' Cleared on every exit path, so the next cycle needs Init again to get a
            ' presentation.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
