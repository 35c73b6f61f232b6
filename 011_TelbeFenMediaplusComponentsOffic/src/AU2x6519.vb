' Grades a PowerPoint exercise by running its lifecycle methods in a fixed order: PreInit, Init,
' InitComplete, PreTest, Test, then TestComplete. PreInit saves the application settings into
' userParameters. Init copies the exercise file into the working folder, opens it into the
' presentation field and adds the presentation settings. PreTest checks that the document is still
' usable and records the two tagged shapes and the state of the animation pane. Test checks the
' animations on slide 1 and sets a score of 0 or 100. TestComplete closes the files, restores the
' saved settings and clears the shared fields.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Automation

''' <summary>
''' Each lifecycle override hands its work to shared helpers under My.Component and adds only the
''' checks for this exercise. Every override reports a non-Ok ReadyState from a helper by returning
''' it at once. The base implementation is called only when every step passes.
''' </summary>
Friend Class AU2x6519
    Inherits AssignedUnitModel

#Region " Variables "

    ''' <summary>
    ''' Filled by PreInit from the application and extended by Init with presentation settings.
    ''' TestComplete restores both from this object, so PreInit must run before Init and before
    ''' TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' PreTest fills these two states through TagShapeOk, and Test reads ShapeIndex from them.
    ''' Apart from that, the class only sets them to Nothing in TestComplete, so Test depends on a
    ''' successful PreTest.
    ''' </summary>
    Private shapeStateJALRALOR1 As Tools.Tag.ShapeState
    Private shapeStateJALRALOR2 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Opened in Init and used by every later phase. TestComplete sets it back to Nothing.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' These three fields are filled when PreTest calls HasNumberAnimationsVisible. The Finally
    ''' blocks of PreTest and Test use them to reselect the ribbon tab and reset the Custom
    ''' Animation pane.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True only when HasNumberAnimationsVisible reports that it changed the view. Nothing
    ''' in this class sets it back to False, so both restore blocks check it.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Gives each phase and each private check its own ErrorNumber. A wrapped failure therefore
    ''' shows which method it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6519_PreInit_Error = &H15820CE
        AU2x6519_Init_Error = &H15820CF
        AU2x6519_InitComplete_Error = &H15820D0
        AU2x6519_PreTest_Error = &H15820D1
        AU2x6519_Test_Error = &H15820D2
        AU2x6519_TestComplete_Error = &H15820D3
        AU2x6519_CheckAnimObject_Error = &H15820D4
        AU2x6519_RecupTimeAnimObject_Error = &H15820D5
    End Enum

#End Region

#Region " Guid "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Exposes the inherited pioPaths value as the component-specific Paths type, so the helpers
    ''' get the working and template folder lookups they need.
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


    ''' <summary>
    ''' Each check stops at its first failure and returns that state to the caller. Only if all
    ''' checks pass does it defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim enuReturn As Base.AssignedUnit.ReadyState

            ' Checks that PowerPoint is installed and that no dialog box is open before anything
            ' else changes. A failure here leaves the application untouched.
            enuReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReturn
            End If

            enuReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReturn
            End If

            ' A Nothing is passed as the fourth argument; the other three are the process name,
            ' the resources and the paths.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths, Nothing)

            ' Saves the user's application settings before the exercise changes them. TestComplete
            ' restores them from this object.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            enuReturn = My.Component.PreInit.FinalTasks(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged by
            ' the Catch above. Any other exception is wrapped here with this phase's error number,
            ' written to the trace and thrown. The same pattern appears in every method below.
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_PreInit_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw BaseException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy and adds the presentation
    ''' settings to userParameters. PreInit must have run first, because this method uses
    ''' userParameters.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfos As Base.Component.FileInfos
        Dim FolderInfos As Base.Component.FolderInfos

        Try
            Dim enuReturn As Base.AssignedUnit.ReadyState
            ' Stops before any file is copied if the common initialisation fails.
            enuReturn = My.Component.Init.CommonTasks(Resources, Paths)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return enuReturn
            End If

            ' Builds one copy request from the source folder to the working folder. The file names
            ' come from the resources, so the same destination name must be used when the file is
            ' opened below and looked up again in PreTest.
            FolderInfos = New Base.Component.FolderInfos
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Resources)

            ' The source and destination names are separate resource keys, so the working copy can
            ' have a different name from the original.
            FileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(FileInfos)

            ' The False argument is passed through to FileCopy as given.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Uses the Presentations.Open arguments ReadOnly = false, Untitled = false and
            ' WithWindow = true, so the copy opens editable, under its own file name and in a
            ' visible window.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximised only when Open returned a presentation, so a Nothing result
            ' does not fail here.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' sauvegarder les parametres active du controleur de presentation
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Receives userParameters after SaveParamPresentation has added to it.
            My.Component.Init.FinalTasks(Resources, Me.Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_Init_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw BaseException

        Finally
            ' The Finally block releases the temporary copy descriptors on every exit path.
            FolderInfos = Nothing
            FileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the learner. It switches to Normal view on slide 1,
    ''' tags slide 1's shapes and then saves the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Uses the presentation that Init opened, so InitComplete must follow Init.
            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Tags the shapes on slide 1 of the active presentation. PreTest later checks these
            ' tags with TagOk and TagShapeOk.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Enregistrer automatiquement la présentation pour eviter le bug du focus tout noir
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim enuReturn As Base.AssignedUnit.ReadyState

            ' Runs after the save, so its final checks see the file as saved.
            enuReturn = My.Component.InitComplete.FinalTasks(Resources, Me.Paths)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_InitComplete_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw BaseException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks that the presentation is still open, tagged and shaped as the exercise expects before
    ''' Test reads it. It also records the animation pane view so that the view can be put back.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' bOk becomes True only after the last check passes. Every early return leaves it False,
        ' so the Finally block restores the view on those paths too.
        Dim bIsModified As Boolean = True
        Dim bOk As Boolean = False
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim enuReturn As Base.AssignedUnit.ReadyState
            enuReturn = My.Component.PreTest.CommonTasks(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            ' The False argument is passed through to Activate as given.
            My.Component.ApplicationManager.Activate(False)

            enuReturn = My.Component.PreTest.GetPresentation(Resources, Me.Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            ' The call fills tabAnimation, isAnimationPaneVisible and isTabAnimationSelected. Its
            ' result tells whether the view had to change, and that decides whether a restore is
            ' needed later.
            bIsModified = My.Component.PreTest.HasNumberAnimationsVisible(Resources,
                                                                              presentation,
                                                                              tabAnimation,
                                                                              isAnimationPaneVisible,
                                                                              isTabAnimationSelected)
            ' The flag is only ever raised here, never cleared. One PreTest that changed the view
            ' is enough to make Test restore it.
            If bIsModified = True Then isInitialViewModified = True

            enuReturn = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            enuReturn = My.Component.PreTest.TagOk(Resources, presentation)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            ' Passes 8 as the third argument to SlidesOk, on the presentation that Init opened.
            enuReturn = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

#Region "Validation des tags"

            ' Both tag checks look at slide 1. They fill the two shapeState fields that Test uses
            ' for shape indexes, so these checks must pass before Test runs.
            enuReturn = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR1", Me.shapeStateJALRALOR1, False)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            enuReturn = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR2", Me.shapeStateJALRALOR2, False)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

#End Region

            ' Runs after the tag checks, so the animation check is made only on a presentation
            ' whose shapes are known to be tagged.
            enuReturn = My.Component.PreTest.AnimationVisibleOk(Resources, presentation)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            enuReturn = My.Component.PreTest.FinalTasks(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReturn
            End If

            ' Reached only when every check returned Ok. It prevents the Finally block from
            ' undoing the view change that Test still needs.
            bOk = True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_PreTest_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw BaseException

        Finally

            ' On failure, whether an early return or an exception, the view is restored at once.
            ' On success it stays changed until the Finally block in Test.
            If (bOk = False) And (isInitialViewModified = True) Then

                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                ' Sets the pane's visibility back to the value recorded by
                ' HasNumberAnimationsVisible.
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades slide 1 with three checks in a fixed order, and the first one that fails sets score 0
    ''' with its own message (A, B or C). The method returns Ok for a zero score too, because the
    ''' score is carried by result and not by the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' The number of main-sequence effects that slide 1 must have.
        Const NUMBER_ANIMATIONS As Int32 = 3

        Dim iSelectionStartJALRALOR1 As Integer = 0
        Dim iSelectionStartJALRALOR2 As Integer = 0
        Dim iIndexBrusque As Integer = 0
        Dim iIndexWave As Integer = 0
        Dim hasAutoTitle As Boolean = True
        Dim hasAutoBrusque As Boolean = True
        Dim hasAutoWave As Boolean = True

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result object is created on every call, so the caller never sees values left from
        ' an earlier run.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Takes the shape indexes that PreTest recorded for the two tagged shapes. The first
            ' one chooses the shape whose AnimationSettings CheckAnimObject inspects.
            iSelectionStartJALRALOR1 = shapeStateJALRALOR1.ShapeIndex
            iSelectionStartJALRALOR2 = shapeStateJALRALOR2.ShapeIndex

            ' Vérifier que le nombre d'animations visibles est de 3
            If presentation.Slides(1).TimeLine.MainSequence.Count <> NUMBER_ANIMATIONS Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que les index retournés sont cohérents avec les paramètres de l'anim à check
            If CheckAnimObject(presentation, iSelectionStartJALRALOR1, iSelectionStartJALRALOR2, iIndexBrusque, iIndexWave) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The three flags start True and can only be set False by this call. Example: three
            ' effects all set to With Previous keep all three True and give score 100. If the Wave
            ' effect is triggered On Click, hasAutoWave becomes False and Html_Response_C is
            ' returned.
            RecupTimeAnimObject(presentation, hasAutoTitle, hasAutoBrusque, hasAutoWave)

            ' Any one effect that is not With Previous fails the whole check.
            If hasAutoTitle = False Or hasAutoBrusque = False Or hasAutoWave = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the count, the effect types and the triggers all pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_Test_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw BaseException
        Finally

            ' Runs on every exit path, including the early score-0 returns and exceptions. It puts
            ' the animation pane and ribbon tab back the way PreTest found them.
            If isInitialViewModified = True Then

                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only after the full-score path. The score-0 paths return their own Ok state
        ' earlier.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the exercise files, restores the user's settings and quits any PowerPoint instance
    ''' opened for a hidden presentation. There are two routes, depending on what CommonTasks
    ''' returns.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim enuReturn As Base.AssignedUnit.ReadyState

            ' A result of None leads to closing the files in the working and template folders
            ' before the settings are restored. Any other non-Ok result only restores the
            ' application settings and returns.
            enuReturn = My.Component.TestComplete.CommonTasks(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' If closing fails on this route, the close state is returned in place of the
                ' CommonTasks result, after the settings have been restored.
                If enuReturn.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                ' Restores the application settings before returning the non-Ok CommonTasks state.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReturn
            End If
            ' Restores the presentation settings before the working file is closed. The
            ' application settings follow later, after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            enuReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReturn
            End If

            ' On the normal route the application settings are restored only after CloseOtherFiles
            ' returns Ok.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            enuReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReturn
            End If

            ' Runs only after every file in the exercise folders has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            enuReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If enuReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_TestComplete_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw BaseException

        Finally
            ' Drops the shared references on every exit path, so that PreTest must fill the shape
            ' states again before Test can read them.
            presentation = Nothing
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#Region " Fonctions Privées "

    ''' <summary>
    ''' Checks the legacy AnimationSettings of the shape at index iNumTitle on slide 1. It then
    ''' scans slide 1's main sequence for effects whose display name matches the Var_SubtitleText
    ''' resource, and reports True only when both a Fly effect and a Wave effect are found. It
    ''' returns the position of each in iIndexBrusque and iIndexWave.
    ''' </summary>
    Private Function CheckAnimObject(presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
                                     ByVal iNumTitle As Integer,
                                     ByVal iNumSubtitle As Integer,
                                     ByRef iIndexBrusque As Integer,
                                     ByRef iIndexWave As Integer) As Boolean

        Dim bBrusque As Boolean = False
        Dim bWave As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try

            ' Vérifier les caractéristiques de l'animation 1
            With presentation.Slides(1).Shapes(iNumTitle).AnimationSettings
                ' Any setting on the shape that differs from the required values ends the check
                ' with False. The settings are entry effect, text level, reverse order, text unit,
                ' sound and after effect.
                If (CInt(.EntryEffect) <> 3588) Or
                   (.TextLevelEffect <> Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels) Or
                   (.AnimateTextInReverse <> MsoTriState.msoFalse) Or
                   (.TextUnitEffect <> Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph) Or
                   (.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone) Or
                   (.AfterEffect <> Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing) Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                    Return False
                End If
            End With

            ' Récupérer d'abord les index des animations souhaitées

            For iNumAnim As Integer = 1 To presentation.Slides(1).TimeLine.MainSequence.Count

                ' The match ignores case and surrounding spaces on both sides. For example, a
                ' display name of "  Subtitle " matches a resource value of "subtitle".
                If (presentation.Slides(1).TimeLine.MainSequence(iNumAnim).DisplayName.ToLower().Trim() = Resources.GetStringValue("Var_SubtitleText").ToLower().Trim()) Then

                    ' If more than one matching effect has the same type, the later index
                    ' overwrites the earlier one. Both types must still appear.
                    Select Case presentation.Slides(1).TimeLine.MainSequence(iNumAnim).EffectType
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            iIndexBrusque = iNumAnim
                            bBrusque = True

                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            iIndexWave = iNumAnim
                            bWave = True

                        ' A matching effect of any other type makes the whole check fail at once.
                        ' For example, a Fade effect in position 2 returns False even if Fly and
                        ' Wave appear later.
                        Case Else
                            Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False
                    End Select
                End If

            Next

            ' Si on n'a pas trouvé les 2 effets souhaités => Erreur
            If Not bBrusque Or Not bWave Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")
                Return True
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw

        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_CheckAnimObject_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw BaseException
        End Try

    End Function

    ''' <summary>
    ''' Scans slide 1's main sequence by each effect shape's "Identite" tag and sets a flag False
    ''' whenever the tagged effect is not triggered With Previous. The flags are never set True
    ''' here, so the caller must start them at True. A kind of effect that is absent leaves its flag
    ''' unchanged.
    ''' </summary>
    Private Sub RecupTimeAnimObject(presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef hasAutoTitle As Boolean, ByRef hasAutoBrusque As Boolean, ByRef hasAutoWave As Boolean)

        Tracehelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")

        Try

            ' Test calls this only after the count and effect-type checks pass, so the loop sees
            ' exactly three effects.
            For i As Integer = 1 To presentation.Slides(1).TimeLine.MainSequence.Count
                ' Effects on shapes with any other tag value are skipped.
                Dim ident As String = presentation.Slides(1).TimeLine.MainSequence(i).Shape.Tags.Item("Identite")
                If (ident = "JALRALOR1") Then
                    If (presentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious) Then
                        hasAutoTitle = False
                    End If

                ElseIf (ident = "JALRALOR2") Then

                    ' For the shape tagged JALRALOR2, only Fly and Wave effects are checked.
                    ' CheckAnimObject has already failed the exercise if any other effect matched
                    ' by display name.
                    Select Case presentation.Slides(1).TimeLine.MainSequence(i).EffectType
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            If (presentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious) Then
                                hasAutoBrusque = False
                            End If

                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            If (presentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious) Then
                                hasAutoWave = False
                            End If
                    End Select
                End If

            Next

            ' Reached after the whole sequence has been scanned. The results are returned only
            ' through the ByRef flags.
            Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject", "OK")

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw

        Catch ex As Exception
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU2x6519_RecupTimeAnimObject_Error
            Trace.TraceError("Error : " & BaseException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw BaseException
        End Try

    End Sub

#End Region

End Class
