' Grades a PowerPoint exercise: slide 1 must hold exactly one shape counted by CountActionButton,
' of the sound action button type, whose mouse-over setting plays the second copied file and
' performs no other action. Later phases rely on earlier ones: PreInit saves user settings, Init
' copies two files and opens the first, InitComplete tags and saves it, PreTest checks it is still
' the prepared file, Test scores it and TestComplete restores settings and closes everything. The
' presentation, saved user parameters and animation-view flags are fields shared across phases.
' Each phase rethrows WindowsApplicationException unchanged and wraps other exceptions with its
' own enuExceptionNumber value.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' AU2 x 6515 : Action sur un bouton
''' </summary>
Friend Class AU2x6515

    Inherits AssignedUnitModel

#Region " Variables globales "

    ''' <summary>
    ''' Set in PreInit, then read by Init (SaveParamPresentation, FinalTasks) and by TestComplete
    ''' (RestoreParamPresentation, RestoreParamApplication), so PreInit has to have completed before
    ''' those phases use it.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Opened in Init and cleared in TestComplete's Finally; InitComplete, PreTest, Test and
    ''' CountActionButton all work on this one instance.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Animation-view state handed to HasNumberAnimationsVisible in PreTest and read back in the
    ''' Finally blocks of PreTest and Test to put the Animation tab and the Custom Animation pane
    ''' back as they were.
    ''' </summary>
    Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    ''' <summary>
    ''' Assigned True only when HasNumberAnimationsVisible returns True; it gates both restore
    ''' blocks, and nothing in this class sets it back to False.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False
#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member to expose pioPaths typed as Component.Paths; the CType throws if the
    ''' base holds an object of another type, and the setter stores the value as given.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Phases "

    ''' <summary>
    ''' Runs the readiness checks in sequence and returns the first state that is not Ok, so the
    ''' dialog check, common tasks and saving of user parameters are skipped once an earlier check
    ''' fails.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim state As AssignedUnit.ReadyState

        Try

            '---- Vérification de la présence de l'application ----
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A failed check returns right after closing the trace, so on a machine without the
            ' application nothing further in this phase runs.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            '--- Vérifie qu'il n'y a aucune boîte de dialogue ouverte ----
            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            '---- Tâches communes à toutes les AU ----
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            '---- Tâches propre à l'AU ----
            '---- Sauvegarde des paramètres utilisateur ----
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '---- Tâches finales ----
            state = My.Component.PreInit.FinalTasks(Resources)
            ' Reached only after userParameters has been saved; a non-Ok state here is returned as
            ' is, without restoring those parameters.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged so the error number set
            ' deeper down survives; only the trace is closed here.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying the PreInit error number and is logged through Trace.TraceError, so callers
            ' receive a WindowsApplicationException from both catch paths.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only when every check above returned Ok, and its state becomes the
        ' phase result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise files into the working folder, opens the first copy and records its
    ''' presentation settings; a non-Ok state from the common tasks stops the phase before any file
    ''' is copied.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim state As AssignedUnit.ReadyState

        Try

            '---- Tâches communes à toutes les AU ----
            state = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If

            '---- Tâches propre à l'AU ----

            Dim fichiers As New BaseComponent.FolderInfos
            ' Both file pairs share one source and one destination folder; the first destination
            ' name is the presentation opened below, and the second is the name Test compares
            ' against the button's mouse-over sound.
            fichiers.SourceFolder = Me.Paths.SourceFilePath
            fichiers.DestinationFolder = Me.Paths(Me.Resources)

            Dim foInfos As BaseComponent.FileInfos
            foInfos = New BaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fichiers.FileInfosList.Add(foInfos)
            foInfos = New BaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            fichiers.FileInfosList.Add(foInfos)

            BaseComponent.FileSystem.FileCopy(fichiers, False)

            My.Component.ApplicationManager.Application.Activate()

            ' The path is built from the same File_DestinationName_1 key used for the copy, so the
            ' file opened is always the one just copied.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '---- Sauvegarde des paramètres de la présentation ----
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            '---- Taches finales ----
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts slide 1 in normal view, tags the slide master design and the master layout used by
    ''' slide 1, then saves so the tags are stored in the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim tagTool As New Tools.Tag
        Dim commonTool As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            '---- Tâches communes à toutes les AU ----
            My.Component.InitComplete.CommonTasks(Me.presentation)
            ' Slide 1 is also the slide whose layout name is looked up below and the only slide
            ' CountActionButton inspects.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            shapeCount = tagTool.TagDesignSM(Me.presentation, 0)

            ' The layout is found by the name of slide 1's CustomLayout, so the tag lands on the
            ' master layout that slide actually uses.
            tagTool.TagSlideMasterLayout(commonTool.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            ' Saving after tagging writes the tags into the working file; the save goes through
            ' the ribbon command rather than the object model.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim catchResult As AssignedUnit.ReadyState
            catchResult = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If catchResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return catchResult
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        Finally

            ' The Finally runs on every exit, including the early return and both rethrows, and
            ' drops the helper references.
            tagTool = Nothing
            commonTool = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Confirms the open presentation is still the prepared exercise before scoring: it fetches the
    ''' presentation, adjusts the animation view, then checks activity, tags, slide count and master
    ''' shapes in that order, returning the first non-Ok state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' PreTestOK turns True only after every check passes; the Finally uses it to tell a
        ' successful run, whose view changes Test undoes later, from an early return or exception.
        Dim NumberAnimationsVisible As Boolean = True
        Dim PreTestOK As Boolean = False

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim state As AssignedUnit.ReadyState
            '---- Tâches communes à toutes les AU ----
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '---- N'affiche pas l'application ----
            My.Component.ApplicationManager.Activate(False)

            '---- Récupère la présentation ouverte ----
            state = My.Component.PreTest.GetPresentation(Me.Resources, Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Every later check in this phase reads Me.presentation, so a failure here has to end
            ' the phase.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '--- Ferme le volet Animation et désactive le bouton pour accéder au volet Animation et bascule si l’onglet Animation est actif ----
            NumberAnimationsVisible = My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected)
            ' Once True, this flag makes PreTest's Finally (on failure) and Test's Finally
            ' reselect the tab and reset the pane.
            If NumberAnimationsVisible Then isInitialViewModified = True

            '---- Vérifie que la présentation est active ----
            state = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '---- Vérifie qu'aucun tag n'a été modifié ----
            state = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '---- Vérifie le nombre de diapositives ----
            state = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
            ' Example: with tags intact but a slide count that SlidesOk rejects for the argument
            ' 8, this return fires, PreTestOK stays False, and the Finally restores the animation
            ' view before the phase ends.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '---- Vérifie le nombre de shape dans le masque autre que pour le titre ----
            state = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 1, 0, 0)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '---- Tâches finales ----
            state = My.Component.PreTest.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Set last inside the Try, so every return above and every exception reaches the
            ' Finally with the flag still False.
            PreTestOK = True

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        Finally

            ' Restores only when PreTest did not succeed; after a successful PreTest the adjusted
            ' view is kept for Test, whose own Finally restores it. The tab is reselected through
            ' UI Automation before the pane visibility is reset to the saved value.
            If Not (PreTestOK) And (Me.isInitialViewModified) Then
                If Me.isTabAnimationSelected Then
                    Dim selectionItemPattern As System.Windows.Automation.SelectionItemPattern = DirectCast(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern)
                    selectionItemPattern.Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the counted shape on slide 1 through a fixed chain of checks; each failure sets Score
    ''' 0 with its own message key yet still returns an Ok state, so a wrong answer is reported as a
    ''' result rather than an error. Only a shape passing every check gets Score 100 and the
    ''' well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim iCount As Integer = 0
        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is replaced at entry, so whatever the caller passed in is discarded and the
        ' returns below fill this fresh object.
        result = New AssignedUnit.Result()

        Try
            ' shape receives the last matching shape; it is meaningful only when the count is
            ' exactly 1, which is why both count checks come before any use of shape.
            iCount = CountActionButton(Me.presentation, shape)

            ' With no match, shape is still Nothing, so this return must stay ahead of the
            ' AutoShapeType check.
            If iCount = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: a sound button plus a second counted shape of another type gives a count of
            ' 2 and Html_Response_B, even though one of them would pass every later check.
            If iCount > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only the sound action button type passes; any other shape type in the counted range
            ' stops here with Html_Response_C.
            If shape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonSound Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All remaining checks read the mouse-over action setting only; a sound assigned to
            ' the click setting alone fails here with Html_Response_D.
            If shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The sound must carry the name stored under File_DestinationName_2, the second file
            ' Init copied; this check runs before the action check, so Html_Response_F is given
            ' where the action check would also fail.
            If Me.Resources.GetStringValue("File_DestinationName_2") <> shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Name Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A shape whose mouse-over also triggers an action fails with Html_Response_E, even
            ' when its sound is right.
            If shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).Action <> Microsoft.Office.Interop.PowerPoint.PpActionType.ppActionNone Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally
            If Not (shape Is Nothing) Then
                shape = Nothing
            End If

            ' Runs on every exit of Test, scored or thrown, and undoes the view changes PreTest
            ' kept after succeeding; the flag stays True, so a later Test call restores again.
            If Me.isInitialViewModified Then

                If Me.isTabAnimationSelected Then
                    Dim selectionItemPattern As System.Windows.Automation.SelectionItemPattern = DirectCast(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern)
                    selectionItemPattern.Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        ' Reached only on the full-score path; the early returns have already closed the trace
        ' with their message key.
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tears the exercise down: restores presentation settings, closes the working file and other
    ''' files, restores user settings, closes what remains in the working and template folders,
    ''' quits the application for hidden presentations and runs final tasks, stopping at the first
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim state As AssignedUnit.ReadyState
            '---- Tâches communes à toutes les AU ----
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers the folder-wide close, and user parameters are
                ' restored whether or not it succeeds. Example: CommonTasks returns None and the
                ' close returns a non-Ok state, so the parameters are restored and the close state
                ' is returned instead of None.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '--- Ferme les fichiers ayant été ouverts automatiquement ----
                    Dim ReadyStateCatch As AssignedUnit.ReadyState
                    ReadyStateCatch = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ReadyStateCatch.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ReadyStateCatch
                    End If
                End If
                '--- Restaure les paramètres utilisateur ----
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '---- Restaure les paramètres de la présentation ----
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            '---- Ferme le fichier de travail ----
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '--- Ferme les fichiers ayant été ouverts automatiquement ----
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Presentation settings were restored while the working file was still open; a failure
            ' closing other files returns here before RestoreParamApplication below runs.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If


            '---- Restaure les paramètres utilisateur ----
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            '--- Ferme les fichiers ayant été ouverts automatiquement ----
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Application parameters are already restored by this point, ahead of the folder-wide
            ' close and the quit that follow.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '--- Ferme les application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '---- Tâches finales ----
            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        Finally
            ' The presentation reference is dropped on every exit of this phase, including returns
            ' and exceptions.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Walks the shapes of slide 1 only, counting those whose AutoShapeType lies in the inclusive
    ''' range 125 to 136 and handing back the last one found through shape; other slides and the
    ''' masters are not inspected. Shapes is 1-based in the PowerPoint object model, hence the loop
    ''' bounds, and a presentation with no slides makes Slides(1) throw, which is wrapped with the
    ''' CountActionButton number.
    ''' </summary>
    Private Function CountActionButton(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef shape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim iCount As Integer = 0

        Tracehelp.DebutTrace(Me.GetType().ToString(), "CountActionButton")

        Try

            For a As Integer = 1 To presentation.Slides(1).Shapes.Count

                ' Example: shapes of types 1, 130 and 125 on slide 1 give a count of 2 with shape
                ' set to the third one, since each match overwrites the previous.
                If presentation.Slides(1).Shapes.Item(a).AutoShapeType >= 125 And presentation.Slides(1).Shapes.Item(a).AutoShapeType <= 136 Then

                    shape = presentation.Slides(1).Shapes.Item(a)
                    iCount += 1

                End If

            Next

            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton", "iCount")

            Return iCount

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountActionButton du point : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6515_CountActionButton_Error
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "CountActionButton")
            Throw wae
        End Try

    End Function

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' One number per method of this class, consecutive in declaration order, set as ErrorNumber on
    ''' wrapped exceptions so a logged error shows which method wrapped it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6515_PreInit_Error = 22492987
        AU2x6515_Init_Error = 22492988
        AU2x6515_InitComplete_Error = 22492989
        AU2x6515_PreTest_Error = 22492990
        AU2x6515_Test_Error = 22492991
        AU2x6515_TestComplete_Error = 22492992
        AU2x6515_CountActionButton_Error = 22492993
    End Enum

#End Region

End Class
