' Grades a PowerPoint exercise: slide 1 of the working presentation must hold exactly one sound
' action button whose mouse-over setting plays the copied sound file and performs no other action.
' The host calls the overridden phases in order: PreInit saves application settings into
' userParameters, and Init copies the exercise files and opens the presentation. InitComplete tags
' and saves it, PreTest validates the workspace, Test scores the slide, and TestComplete closes
' files and restores settings. The presentation reference, the saved settings and the
' animation-view flags are shared between these phases.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Automation

''' <summary>
''' Each phase override returns the base class result when every step succeeded, and returns the
''' first non-Ok ReadyState from a helper step as soon as one occurs.
''' </summary>
Friend Class AU2x8515
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number from this enum, so a logged error
    ''' number identifies the phase or method that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Exception lorsque une erreur est survenue dans un point d'intervention lors de la phase d'initialisation
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU2x8515_preinit_error = 74532014
        AU2x8515_init_error = 74532015
        AU2x8515_initcomplete_error = 74532016
        AU2x8515_pretest_error = 74532017
        AU2x8515_test_error = 74532018
        AU2x8515_testcomplete_error = 74532019
        AU2x8515_countactionbutton_error = 74532020
    End Enum

#Region "Fields"
    ''' <summary>
    ''' Filled by PreInit with the application settings it saves, then passed to Init for
    ''' presentation settings and to TestComplete, which restores both.
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Receives the count returned by TagDesignSM in InitComplete.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Opened in Init, read by InitComplete, PreTest and Test, and set back to Nothing in the
    ''' Finally block of TestComplete whatever the outcome.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' The ribbon tab element and the flags below are handed to HasNumberAnimationsVisible in
    ''' PreTest; the Finally blocks of PreTest and Test use them to reselect that tab and reset the
    ''' Custom Animation pane visibility.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing

    ''' <summary>
    ''' Set only when HasNumberAnimationsVisible returns True; while False, no Finally block touches
    ''' the tab or the pane.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths value typed as PowerPoint paths; the indexer Paths(Resources)
    ''' gives the working folder and SourceFilePath gives the folder the exercise files come from.
    ''' </summary>
    Protected Overloads Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "MEthods"

#Region "Protected Methods"

#Region "PreInit"

    ''' <summary>
    ''' Runs the readiness checks first and stops at the first non-Ok result, before any application
    ''' settings are changed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' When the application is not installed, the method returns that result at once, and
            ' no later step runs.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result

            End If

            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' The common preparation runs only after both checks pass, so nothing is changed on a
            ' machine that is not ready.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' These settings must be captured here, before Init and later phases change anything,
            ' because TestComplete restores them from this field.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            result = My.Component.PreInit.FinalTasks(Me.Resources)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' A WindowsApplicationException is rethrown unchanged; any other exception is wrapped
            ' with the phase-specific error number and logged, so callers only ever see
            ' WindowsApplicationException.
            Dim appException As _
                New WindowsApplicationException( _
                    String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)

            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_preinit_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the two exercise files into the working folder, opens the first one and prepares the
    ''' presentation; it depends on userParameters having been set by PreInit.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim filePaths As Client.Plugin.Base.Component.FileInfos

        Try
            Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return result
            End If

            ' Both copies share this source folder and the working folder given by the Paths
            ' indexer, and each FileInfos entry pairs a source name with a destination name from
            ' the resources.
            Dim directoryPaths As New Client.Plugin.Base.Component.FolderInfos() With _
                {
                 .SourceFolder = Me.Paths.SourceFilePath, _
                 .DestinationFolder = Me.Paths(Me.Resources)
                }

            filePaths = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            directoryPaths.FileInfosList.Add(filePaths)

            ' The second file is the one whose destination name Test later compares with the sound
            ' name of the action button.
            filePaths = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            directoryPaths.FileInfosList.Add(filePaths)

            ' The copy must finish before openFile, which opens the copy named by
            ' File_DestinationName_1 in the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(directoryPaths, False)

            My.Component.ApplicationManager.Application.Activate()

            ' When openFile returns Nothing, the window is not maximized, but saving the
            ' presentation settings and the final tasks still run.
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_init_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appException
        Finally
            ' Runs on success and on failure, releasing the reused FileInfos reference.
            filePaths = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Prepares the opened presentation for grading: it shows slide 1 in normal view, tags the
    ''' design and the matching master layout, then saves the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim saveTag As Tag = New Tag()
        Dim saveCommon As Tools.Common = New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Slide 1 must be active in normal view because the tagging below and the grading in
            ' Test both work on slide 1.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            Me.shapeCount = saveTag.TagDesignSM(Me.presentation, 0)
            ' Looks up the master custom layout whose name matches the layout used by slide 1 and
            ' tags it.
            saveTag.TagSlideMasterLayout(saveCommon.GetMasterCustomLayout(Me.presentation.Slides(1).CustomLayout.Name, Me.presentation, 1))

            ' Saves through the ribbon FileSave command so the tags written above are stored in
            ' the working file before the learner starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_initcomplete_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appException
        Finally
            saveTag = Nothing
            saveCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks that the workspace is ready before grading, stopping at the first non-Ok check; it
    ''' also records how the animation view looked so it can be restored later.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Set to True only after every check passes, so the Finally block restores the view only
        ' when PreTest returns early or throws; after a full pass, Test restores it in its own
        ' Finally block.
        Dim encounterError As Boolean = False

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Confirms the working presentation named by File_DestinationName_1 is still available
            ' before the remaining checks use Me.presentation.
            result = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Fills tabAnimation and the two visibility flags through this call; when it returns
            ' True the view is marked as modified so it is put back afterwards.
            If My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected) Then _
                Me.isInitialViewModified = True

            result = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result

            End If

            result = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result

            End If

            result = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result

            End If

            result = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 1, 0, 0)
            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result

            End If

            result = My.Component.PreTest.FinalTasks(Me.Resources)

            If result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result

            End If

            encounterError = True

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As System.Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_pretest_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())


            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appException
        Finally
            ' Reselects the saved ribbon tab through UI Automation when it was selected before,
            ' then sets the Custom Animation pane to its recorded visibility.
            If encounterError = False And Me.isInitialViewModified = True Then

                If Me.isTabAnimationSelected = True Then
                    CType(Me.tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).[Select]()
                End If

                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Scores slide 1 against a fixed chain of checks; each failed check sets score 0 and a
    ''' resource message and returns Ok, so a wrong answer is a graded result, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim actionButtonCount As Integer = 0
        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result is assigned before the Try, so the caller's ByRef variable is replaced even
        ' when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' The shape argument receives the last action button found on slide 1; it is only read
            ' once the count is exactly 1.
            actionButtonCount = Me.CountActionButton(Me.presentation, shape)

            ' No action button on slide 1 gives the Html_Response_SRF message.
            If actionButtonCount = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Two or more action buttons give Html_Response_B; for example a slide with a sound
            ' button and a home button yields count 2 and stops here.
            If actionButtonCount > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With a count of 1 the loop assigned shape, so it is not Nothing here; any action
            ' button type other than the sound button fails with Html_Response_C.
            If shape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonSound Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The mouse-over setting, not the click setting, must play a sound taken from a file;
            ' any other sound effect type fails with Html_Response_D.
            If shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The sound name must equal the destination name of the second file copied in Init, so
            ' a file with another name fails with Html_Response_F.
            If Me.Resources.GetStringValue("File_DestinationName_2") <> shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Name Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The button must do nothing besides playing the sound on mouse-over; any mouse-over
            ' action fails with Html_Response_E.
            If shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).Action <> Microsoft.Office.Interop.PowerPoint.PpActionType.ppActionNone Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Full score is given only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As System.Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_test_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appException
        Finally
            shape = Nothing

            ' Runs on each early return, on full success and on exceptions, reapplying the tab
            ' selection and pane visibility recorded in PreTest.
            If Me.isInitialViewModified = True Then
                If Me.isTabAnimationSelected = True Then
                    CType(Me.tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).[Select]()
                End If

                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Ends the session: closes the working files, restores the saved settings and quits the
    ''' application, taking a shorter restore path when the common tasks are not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' In the waiting state the files in the working and template folders are
                ' closed first; if that fails, application settings are restored and its result
                ' is returned.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resultTemp As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If resultTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return resultTemp
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result

            Else
                ' Presentation settings are restored while the working file is still open, before
                ' CloseWorkingFile closes it.
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                ' If other files cannot be closed, the method returns here, before application
                ' settings are restored and before the folders are cleared.
                result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return result

                End If

                ' Application settings are restored only after presentation files other than the
                ' working one have closed, and before the working and template folders are
                ' cleared.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                    Return result
                End If

                ' Runs after the folder files are closed and before FinalTasks.
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                result = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return result
                End If

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_testcomplete_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appException
        Finally
            ' Releases the presentation on every path, including early returns and exceptions.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Private Methods"

#Region "CountActionButton"

    ''' <summary>
    ''' Counts the action buttons on slide 1 by auto-shape type and returns the count; the ByRef
    ''' shape is set to the last match and left as passed when none matches.
    ''' </summary>
    Private Function CountActionButton(presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef shape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim count As Integer = 0

        Tracehelp.DebutTrace(Me.GetType().ToString(), "CountActionButton")

        Try

            ' Shapes collections are 1-based, so the loop runs from 1 to Count and does nothing on
            ' an empty slide.
            For i As Integer = 1 To presentation.Slides(1).Shapes.Count

                ' The action-button members of MsoAutoShapeType form one contiguous range from
                ' Custom to Movie, so this single range test matches every action-button type.
                If presentation.Slides(1).Shapes(i).AutoShapeType >= Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonCustom And _
                   presentation.Slides(1).Shapes(i).AutoShapeType <= Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonMovie Then

                    ' Each match overwrites shape, so with several buttons it holds the last one
                    ' in z-order; Test stops on a count above 1 before reading it.
                    shape = presentation.Slides(1).Shapes(i)

                    count += 1

                End If

            Next i

            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton", "iCount")

            Return count

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton")
            Throw
        Catch ex As System.Exception
            ' Non-framework exceptions, such as COM errors while reading shapes, are wrapped with
            ' the CountActionButton error number; Test rethrows that wrapper unchanged.
            Dim appException As New _
                WindowsApplicationException( _
                    "Une erreur est survenue durant la vérification de la fonction CountActionButton du point : " & _
                    Me.GetType().ToString(), ex)

            appException.ErrorNumber = CType(enuExceptionNumber.AU2x8515_countactionbutton_error, System.Int64)
            Trace.TraceError("Error : " & appException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton")

            Throw appException
        End Try

    End Function

#End Region

#End Region

#End Region

End Class
