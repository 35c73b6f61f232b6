' Grades a PowerPoint exercise through the AssignedUnitModel lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, which share state through this class's fields.
' PreInit saves the user's application settings into userParameters. Init copies the exercise file
' into the unit folder and opens it into presentation, and PreTest fetches the presentation again,
' possibly changing the animation view and recording what it changed so it can be put back. Test
' scores 100 only when the slide show advances on one-second timings over all slides, with no
' slide hidden, and every slide uses a diamond-out transition with the configured sound file;
' otherwise it scores 0 with the message of the first failed check. TestComplete closes files,
' restores the saved settings and clears presentation. Each phase returns the first non-Ok ready
' state at once, rethrows WindowsApplicationException unchanged, and wraps any other exception
' with that phase's number from enuExceptionNumber.
Imports System.Web.HttpUtility
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Automation

Class AU2x8521
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit, then handed to Init's SaveParamPresentation and FinalTasks and to the
    ''' restore calls in TestComplete, so it holds nothing until PreInit has run.
    ''' </summary>
    Private userParameters As UserParameters

    ''' <summary>
    ''' Set by Init from openFile, passed to GetPresentation in PreTest, read by Test, and set back
    ''' to Nothing in TestComplete's Finally block.
    ''' </summary>
    Dim presentation As Presentation = Nothing

    ''' <summary>
    ''' These three fields are passed to HasNumberAnimationsVisible in PreTest and read back in the
    ''' Finally blocks of PreTest and Test to reselect the animation tab and reset the Custom
    ''' Animation pane.
    ''' </summary>
    Dim tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True only when HasNumberAnimationsVisible returns True and nothing here resets it,
    ''' so once set, Test's Finally block restores the view on every later call.
    ''' </summary>
    Dim isInitialViewModified As Boolean = False
    Dim isAnimationPaneVisible As Boolean = False
    Dim isTabAnimationSelected As Boolean = False


    Public Overrides ReadOnly Property Guid As System.Guid

        Get


        End Get

    End Property

    ''' <summary>
    ''' Shadows the base member, and both accessors go straight to pioPaths, so Paths(Resources),
    ''' Paths.SourceFilePath and Paths.TemplateFolder all read that one field.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' The ErrorNumber set in the catch block of the method each member names, numbered upward
    ''' from 74532055. PreInit uses 74532055, Init 74532056, and so on up to CheckTransition at
    ''' 74532061.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8521_preinit_error = 74532055
        AU2x8521_init_error
        AU2x8521_initcomplete_error
        AU2x8521_pretest_error
        AU2x8521_test_error
        AU2x8521_testcomplete_error
        AU2x8521_checktransition_error
    End Enum


    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Dim Sortie As AssignedUnit.ReadyState

        Try

            '1 Pré-requis

            Sortie = My.Component.PreInit.isApplicationInstalled(Resources)

            ' The first failing prerequisite returns its state unchanged, so the common tasks and
            ' the saving of user parameters below are skipped.
            If Sortie.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return Sortie

            End If

            ' Runs only once the application check has passed.
            Sortie = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If Sortie.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return Sortie

            End If

            ' 1bis Opérations communes 

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' 1ter Enregistrement de sauvegarde des paramètres utilisateur

            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' 2 Tâches de fin

            Sortie = My.Component.PreInit.FinalTasks(Resources)

            ' When FinalTasks is not Ok, userParameters has already been captured, so TestComplete
            ' can still restore those settings.
            If Sortie.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return Sortie

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A bare Throw keeps the original exception and its ErrorNumber, so errors raised by
            ' the shared components are not numbered again by this class.
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)

            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_preinit_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw NewException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' On success the result comes from the base class, not from Sortie.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim Sortie As AssignedUnit.ReadyState
        Dim FileInfos As FileInfos

        Try
            ' 1 Opérations communes

            Sortie = My.Component.Init.CommonTasks(Resources, Paths)

            If Sortie.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return Sortie

            End If

            Dim FolderInfos As New FolderInfos

            With FolderInfos

                .SourceFolder = Paths.SourceFilePath
                ' The destination is Paths indexed by Resources, which is the same folder that
                ' TestComplete later passes to CloseAllFilesInJalralorFolders.
                .DestinationFolder = Paths(Resources)

            End With

            ' 1.1 Copie du rapport dans le rep AU
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            ' Copies the source file named by File_SourceName_1 into the unit folder under the
            ' name File_DestinationName_1, so the exercise always works on a copy of the source.
            FileSystem.FileCopy(FolderInfos, False)

            ' PowerPoint is activated before openFile, so the window it opens becomes the
            ' ActiveWindow that the maximize step below relies on.
            My.Component.ApplicationManager.Application.Activate()

            ' Here the resource key itself is passed, whereas PreTest passes the value read from
            ' that key.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)


            ' If openFile returns Nothing, Init skips maximizing and still carries on to the
            ' parameter steps without returning a non-Ok state.
            If Not presentation Is Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            End If


            ' 1ter Enregistrement des paramètres utilisateur
            Call My.Component.Init.SaveParamPresentation(userParameters)

            ' 2 Tâches de fin
            Call My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_init_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw NewException

        Finally
            ' Runs on every exit, including the early return and both rethrows.
            FileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim Sortie As AssignedUnit.ReadyState


        Try

            ' Uses the presentation opened by Init, so InitComplete must follow Init.
            Call My.Component.InitComplete.CommonTasks(presentation)

            ' Puts the window in normal view on slide 1 before the save, so the saved file reopens
            ' in that view.
            Call My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Runs the ribbon's FileSave command, which acts on the active presentation and not
            ' explicitly on the presentation field.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' 2 Tâches de fin

            Sortie = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If Sortie.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return Sortie

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_initcomplete_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw NewException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Becomes True only after every check has passed; the Finally block uses it to decide
        ' whether to undo the view changes.
        Dim preTestOk As Boolean = False
        Dim state As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")


        Try

            ' 1 Opérations communes
            state = My.Component.PreTest.CommonTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' 2 Obtention du nom de la présentation

            My.Component.ApplicationManager.Activate(False)

            ' Fetches the working presentation again by its file name, from the value of
            ' File_DestinationName_1, using the same presentation field.
            state = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' The animation view may change before the checks below run, so any later early return
            ' or exception must undo it, which is the job of the Finally block.
            If My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected) Then

                isInitialViewModified = True

            End If

            ' 4 Présentation active ?

            state = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' 5 Tag de vérification

            state = My.Component.PreTest.TagOk(Resources, presentation)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            '6 Slides exactes ?

            state = My.Component.PreTest.SlidesOk(Resources, presentation, 8)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If
            ' 3 Tâches de fin

            state = My.Component.PreTest.FinalTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' Reached only when every ready state above was Ok.
            preTestOk = True

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)

            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_pretest_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw NewException
        Finally
            ' Restores the view only when PreTest failed or threw; after a successful PreTest the
            ' restore is left to Test's Finally block.
            If Not preTestOk And isInitialViewModified Then

                If isTabAnimationSelected Then

                    ' Reselects the tab through UI Automation's SelectionItemPattern, using the
                    ' element recorded by HasNumberAnimationsVisible.
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()

                End If

                ' Shows or hides the Custom Animation command bar to match the visibility recorded
                ' before PreTest changed it.
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim boolAdvance As Boolean = False
        Dim boolTime As Boolean = False
        ' Starts True and can only turn False, so one slide whose AdvanceTime is not 1 is enough
        ' to fail the timing check.
        Dim boolAdvanced As Boolean = True

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Created before the Try block, so the caller's result is replaced even when the test
        ' later throws.
        result = New AssignedUnit.Result

        Try

            '1. Erreur 1 : Mode Defilement

            If presentation.SlideShowSettings.AdvanceMode <> PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings Then

                ' The advance mode is checked first, so a show not set to use slide timings fails
                ' with Html_Response_A whatever the slides contain.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                ' A failed grade is still an Ok ready state; only Score and Message tell pass from
                ' fail.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' 2. Erreur 3 : Intervalle de diapositives 

            If presentation.SlideShowSettings.RangeType <> PpSlideShowRangeType.ppShowAll Then

                ' A partial slide range and a hidden slide further down both report
                ' Html_Response_D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' 3. Erreurs 4, 5 et 6

            For diapositive As Integer = 1 To presentation.Slides.Count

                '3.1. Si on cache une diapositive
                If presentation.Slides(diapositive).SlideShowTransition.Hidden = MsoTriState.msoTrue Then

                    ' Stops the loop at the first hidden slide, so the slides after it are not
                    ' checked.
                    boolAdvance = True
                    Exit For

                End If

                '3.2. Si on ne conserve pas le choix d'avancement automatique des diapositives

                If presentation.Slides(diapositive).SlideShowTransition.AdvanceOnTime = MsoTriState.msoFalse Then

                    ' Only msoFalse counts as a failure here; any other AdvanceOnTime value lets
                    ' the loop go on to the time check.
                    boolTime = True
                    Exit For

                End If

                '3.3. Si on ne conserve pas le temps d'avancement automatique de 1 seconde 

                If presentation.Slides(diapositive).SlideShowTransition.AdvanceTime <> 1 Then

                    ' Unlike the two checks above, this one does not leave the loop, so a hidden
                    ' slide further on can still take precedence.
                    boolAdvanced = False

                End If

            Next

            ' The order of precedence is hidden slide, then AdvanceOnTime, then AdvanceTime. For
            ' example, with three slides where slide 2 has AdvanceTime 2 and slide 3 is hidden,
            ' boolAdvanced turns False at slide 2, then boolAdvance is set at slide 3, and the
            ' result is Html_Response_D, not Html_Response_C.
            If boolAdvance Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                If boolTime Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")

                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                Else

                    If Not boolAdvanced Then

                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")

                        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If

                End If


                ' 2. Test des transitions

                If Not CheckTransition(presentation) Then
                    ' Transitions are checked only after every timing and visibility check has
                    ' passed. A WindowsApplicationException from CheckTransition is rethrown below
                    ' unchanged and keeps its checktransition error number.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")

                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

                ' Full marks need every check above to pass. A presentation with no slides passes
                ' both slide loops, because neither loop runs.
                result.Score = 100
                result.Message = Resources.HtmlWellDone


            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)

            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_test_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw NewException
        Finally
            ' Runs on every return path of Test, whether it passes, fails or throws, and undoes
            ' the view change whenever PreTest recorded one.
            If isInitialViewModified Then

                If isTabAnimationSelected Then

                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()

                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")


        Try

            Dim TestCompleteCommonTask As AssignedUnit.ReadyState

            ' 1.b.1 Tâches communes

            TestCompleteCommonTask = My.Component.TestComplete.CommonTasks(Resources)

            ' A non-Ok state from the common tasks ends TestComplete after restoring the
            ' application parameters, and the working file is not closed.
            If TestCompleteCommonTask.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Si l'application est fermée
                If TestCompleteCommonTask.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Per the comment below, None means the application is closed, and only in
                    ' that case are the unit and template folders swept before returning.
                    Dim CloseAllFilesInJalralorFoldersCommonTask As AssignedUnit.ReadyState

                    ' 1.2.5 Fermeture de tous les fichiers une fois l'application lancée

                    CloseAllFilesInJalralorFoldersCommonTask = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If CloseAllFilesInJalralorFoldersCommonTask.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        ' Restores the application parameters on this early return too, so the
                        ' user's settings come back even when the sweep fails.
                        Call My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return CloseAllFilesInJalralorFoldersCommonTask

                    End If

                End If

                ' 1.b.2 Restauration des paramètres infos-documents 

                Call My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' After a successful sweep, the original None state is returned, not Ok.
                Return TestCompleteCommonTask

            End If

            ' 1.c.1 Restauration des paramètres infos-documents 

            Call My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' 1.c.2 Fermeture du document de l'AU

            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            '3 Test des erreurs

            Dim retour_CloseOtherFiles As AssignedUnit.ReadyState

            ' Runs after the working file at index 1 has been closed, so the files still open at
            ' this point are the other files.
            retour_CloseOtherFiles = My.Component.TestComplete.CloseOtherFiles(Resources)

            If retour_CloseOtherFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return retour_CloseOtherFiles

            End If

            ' 2 Opérations postérieures

            Call My.Component.TestComplete.RestoreParamApplication(userParameters)

            Dim retour_CloseAllFilesInJalralorFolders As AssignedUnit.ReadyState

            ' Sweeps the same unit folder Init copied into, together with the template folder.
            retour_CloseAllFilesInJalralorFolders = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If retour_CloseAllFilesInJalralorFolders.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return retour_CloseAllFilesInJalralorFolders

            End If

            ' 3 Vérifie si Microsoft PowerPoint doit etre arrete

            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' 4 Tâches de fin

            Dim FinalTasksTestComplete As AssignedUnit.ReadyState

            ' Reached only after every close step returned Ok.
            FinalTasksTestComplete = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If FinalTasksTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return FinalTasksTestComplete

            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x8521_testcomplete_error

            Trace.TraceError("Error : " + NewException.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw NewException

        Finally
            ' Drops this object's reference on every exit, so Test cannot run again until Init
            ' opens the file once more.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' The parameter hides the presentation field; Test passes that field in. The method returns
    ''' False at the first slide that fails either check.
    ''' </summary>
    Private Function CheckTransition(ByVal presentation As Presentation) As Boolean

        Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckTransition")

        Try
            'Check all the slides in the presentation
            For diapositive = 1 To presentation.Slides.Count

                'check if the transition is the expected effect
                With presentation.Slides(diapositive).SlideShowTransition
                    ' Any entry effect other than ppEffectDiamondOut fails the slide, before its
                    ' sound is looked at.
                    If .EntryEffect <> PpEntryEffect.ppEffectDiamondOut Then

                        Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition", "False")

                        Return False
                    End If
                End With

                'check if the transition is made with the expected sound
                If presentation.Slides(diapositive).SlideShowTransition.SoundEffect.Type <> PpSoundEffectType.ppSoundFile OrElse presentation.Slides(diapositive).SlideShowTransition.SoundEffect.Name.ToLower() <> Resources.GetStringValue("Var_SoundTransition").ToLower() Then

                    ' OrElse means the sound Name is read only for ppSoundFile sounds. Both names
                    ' are lowercased, so the match with Var_SoundTransition ignores case.
                    Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition", "False")

                    Return False
                End If

            Next

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition", "True")
            Return True
        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition")
            Throw

        Catch ex As Exception
            Dim appError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckTransition du point : " + Me.GetType().ToString(), ex)
            ' Only exceptions that are not already WindowsApplicationException get this number;
            ' Test then rethrows the wrapped exception without renumbering it.
            appError.ErrorNumber = enuExceptionNumber.AU2x8521_checktransition_error

            'Trace error
            Trace.TraceError("Error : " + appError.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition")

            'Throw Custom Exception
            Throw appError
        End Try
    End Function

End Class
