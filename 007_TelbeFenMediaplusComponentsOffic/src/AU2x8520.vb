' Runs one scripted PowerPoint exercise through six phases that the plugin base class calls in
' order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks PowerPoint
' and saves the user's application settings. Init copies a presentation and a second file into the
' working folder and opens the presentation, and InitComplete saves it in a known view. PreTest
' checks that the presentation is still usable. Test grades every slide's transition effect and
' sound. TestComplete restores the settings and empties the folders. The fields carry the saved
' settings, the open presentation and the animation-pane view state from one phase to the next.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Automation
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Each phase method calls Tracehelp.DebutTrace first and calls FinTrace before every exit,
''' including early returns and rethrows. Any ReadyState other than Ok from a shared helper is
''' returned at once, so the later steps of that phase are skipped.
''' </summary>
Class AU2x8520
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Gives one error number per phase, 74532049 through 74532054 in phase order. Only exceptions
    ''' that are not already a WindowsApplicationException are wrapped and given one of these
    ''' numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8520_preinit_error = 74532049
        AU2x8520_init_error = 74532050
        AU2x8520_initcomplete_error = 74532051
        AU2x8520_pretest_error = 74532052
        AU2x8520_test_error = 74532053
        AU2x8520_testcomplete_error = 74532054
    End Enum

#Region "Variable"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and handed to the Init, SaveParamPresentation and
    ''' TestComplete restore helpers, so PreInit must run before those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in Init from the copied file, handed to the PreTest checks, read by Test, and reset to
    ''' Nothing in TestComplete's Finally block whatever the outcome.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' No line in this class assigns this field or the two flags below except by passing them to
    ''' HasNumberAnimationsVisible. The Finally blocks of PreTest and Test then read them to put the
    ''' Animations tab and the "Custom Animation" bar back as they were.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True only when HasNumberAnimationsVisible returns True. It is the gate for the view
    ''' restoration in PreTest and Test.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the base field pioPaths to Component.Paths on every read. Paths(Resources) gives the
    ''' working folder, SourceFilePath the source and TemplateFolder(Resources) the templates
    ''' folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PREINIT"
    ''' <summary>
    ''' The checks run in order: application installed, PowerPoint dialog box closed, then common
    ''' tasks and FinalTasks. The first non-Ok result is returned as is. MyBase.PreInit is called
    ''' only when all of them pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim rslt As ReadyState

            'Tester si l'application est installée
            rslt = My.Component.PreInit.isApplicationInstalled(Resources)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rslt
            End If

            'Tester si la boite de dialogue Windows Powerpoint est fermée
            rslt = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rslt
            End If

            'Commun Preinit 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Takes the snapshot of the application settings that TestComplete later restores with
            ' RestoreParamApplication.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Commun Preinit 
            rslt = My.Component.PreInit.FinalTasks(Resources)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rslt
            End If

        Catch wae As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged with a bare Throw, which keeps
            ' its own error number and stack. Only other exceptions reach the wrapping branch
            ' below.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                        & Me.GetType().ToString(), ex)
            ' Keeps the original exception as the inner exception and tags it with this phase's
            ' number before logging and throwing.
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_preinit_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try

        'Fin de la trace
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base result is returned only after every check above has passed.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "INIT"
    ''' <summary>
    ''' Copies two files from SourceFilePath into the working folder in one FileCopy call, brings
    ''' PowerPoint forward, opens the first copy and maximizes its window. It then saves the
    ''' presentation settings and runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try block so that the Finally block can clear it on every exit
        ' path.
        Dim fileInfos As BaseComponent.FileInfos

        Try

            'tache init commun 
            Dim Rslt = My.Component.Init.CommonTasks(Resources, Paths)
            If Rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return Rslt
            End If

            'coller le fichier dans le dossier de travail du stagiaire 
            'création d'une objet de type fileInfos pour la copie du fichiers de la classe
            Dim fileInfos_cut_copy As New BaseComponent.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath,
                                                                            .DestinationFolder = Me.Paths(Resources)}

            'Remplissage de la collection

            fileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                    Resources.GetStringValue("File_DestinationName_1"))

            ' The first pair uses the key File_DestinationName_1, the file that openFile opens
            ' below and that PreTest looks up again by the same key.
            fileInfos_cut_copy.FileInfosList.Add(fileInfos)

            ' The variable is reused for the second pair. Its File_DestinationName_2 value is the
            ' name that Test later requires as the transition sound of slide 1.
            fileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_2"),
                                                    Resources.GetStringValue("File_DestinationName_2"))
            fileInfos_cut_copy.FileInfosList.Add(fileInfos)

            'copier le fichier de la class dans le dossier de l'utilisateur 
            BaseComponent.FileSystem.FileCopy(fileInfos_cut_copy, False)

            ' PowerPoint is activated before openFile so that the copied presentation opens in the
            ' foreground application.
            My.Component.ApplicationManager.Application.Activate()

            'ouvrir le fichier que l'on vient de copier 
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            'récupérer les paramètres d'utilisateur 

            If Not Me.presentation Is Nothing Then
                ' ActiveWindow is touched only when a presentation came back, because with no open
                ' presentation there may be no window to maximize.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' This runs even when openFile returned Nothing. The shared userParameters object set
            ' in PreInit is passed to it.
            My.Component.Init.SaveParamPresentation(userParameters)

            'commun init 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                  & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            fileInfos = Nothing
        End Try

        'Fin de la trace
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "INITCOMPLETE"
    ''' <summary>
    ''' Hands the opened presentation to the shared tasks, shows slide 1 in Normal view and then
    ''' saves the file, so the trainee starts from that saved state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            'enregistrer le fichier de la classe 
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'afficher une slide sur deux slides 

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Runs PowerPoint's built-in FileSave command through ExecuteMso, which acts on the
            ' active presentation rather than on this.presentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'commun initcomplete 
            Dim rslt = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rslt
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                        & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try

        'Fin de la trace
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PRETEST"
    ''' <summary>
    ''' Checks the open presentation in order: shared tasks, GetPresentation by the
    ''' File_DestinationName_1 name, animation view state, active presentation, tag, slide count
    ''' with the value 8, then FinalTasks. Each non-Ok result ends the phase early.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim rslt As ReadyState
        ' Set to True only as the last step of the Try block. The Finally block below therefore
        ' restores the view only after an early return or an exception. After a full pass it
        ' leaves the view for Test's Finally block to restore.
        Dim IsKo As Boolean = False


        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Commun PreTest 
            rslt = My.Component.PreTest.CommonTasks(Resources)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If

            'Activer PowerPoint
            My.Component.ApplicationManager.Activate(False)

            ' The presentation field and the destination file name are both passed, so this check
            ' works on the same file that Init copied and opened.
            rslt = My.Component.PreTest.GetPresentation(Resources, Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If

            '----------------------------------------------------------------------
            'Les Contrôles spécifiques
            If My.Component.PreTest.HasNumberAnimationsVisible(Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected) = True Then
                ' A True result marks that the view was changed, so that a Finally block puts the
                ' tab selection and the pane visibility back.
                Me.isInitialViewModified = True
            End If

            'Vérification que les paramètres sont bon pour continuer .
            rslt = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If

            'Contrôle que la barre d'outil est trouvée dans l'éxécutable PowerPoint 
            rslt = My.Component.PreTest.TagOk(Resources, Me.presentation)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If

            ' Passes 8 as the expected slide count. A non-Ok answer stops PreTest here.
            rslt = My.Component.PreTest.SlidesOk(Resources, Me.presentation, 8)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If


            'Fin Les Contrôles spécifiques
            '---------------------------------------------------------

            'Commun PreTest 
            rslt = My.Component.PreTest.FinalTasks(Resources)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rslt
            End If

            'Finalement
            IsKo = True

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                                        & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_pretest_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx

        Finally

            'Rétablir la visibilité du Ruban s'il a été ouvert à un moment 
            'ou au démarrage du pretest
            If Not IsKo And Me.isInitialViewModified Then
                'Pour contourner des bugs d'affichage il faut sélectionner l'onglet initialement sélectionné
                If Me.isTabAnimationSelected Then
                    ' Uses UI Automation to select the tab element that was captured earlier
                    ' before showing or hiding the command bar. This order is the workaround that
                    ' the comment above describes.
                    DirectCast(Me.tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        'Fin de la trace
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Grades on all slides at once through Slides.Range(). The checks run in order and the first
    ''' one that fails sets score 0 and its message. A failed check still returns an Ok ReadyState,
    ''' because a wrong answer is a result and not an error. Every return here runs the Finally
    ''' block, which restores the animation view.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Déclarations
        result = New Result

        ' When slides differ, the range reports a mixed value. The first check catches no
        ' transition at all.
        Try
            'Valider l'activation 
            If Me.presentation.Slides.Range().SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectNone Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Example: slide 1 uses Diamond Out and slide 2 uses another effect, so the range
            ' reports ppEffectMixed and the answer gets Html_Response_C rather than D.
            If Me.presentation.Slides.Range().SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectMixed Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every slide has the same effect. Any common effect other than
            ' Diamond Out gives Html_Response_D.
            If Not Me.presentation.Slides.Range().SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectDiamondOut Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Valider le type du son 
            If Me.presentation.Slides.Range().SlideShowTransition.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundEffectsMixed Then
                ' From here on every slide has Diamond Out. Mixed sound types across slides share
                ' Html_Response_F with the sound-name mismatch below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Valider le nom du son pour toutes les diapositives 
            If Me.presentation.Slides.Range().SlideShowTransition.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                ' Any single sound type other than a sound file, such as no sound or a built-in
                ' sound, gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'valider que le son inserer est le meme pour toutes les diapositives 
            Dim cpt As Integer

            ' Names are compared in lower case, so "Sound.WAV" and "sound.wav" count as the same.
            ' The loop starts at slide 1 and compares it with itself, which always matches.
            Dim strName As String = Me.presentation.Slides.Item(1).SlideShowTransition.SoundEffect.Name.ToLower
            ' Slides.Item is 1-based, so the loop runs from 1 to Count inclusive.
            For cpt = 1 To Me.presentation.Slides.Count
                If Me.presentation.Slides.Item(cpt).SlideShowTransition.SoundEffect.Name.ToLower <> strName Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")

                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next
            'VALIDER que le nom de cette effet de transition est bien le nom defini dans le resource manager

            If Not Me.presentation.Slides.Item(1).SlideShowTransition.SoundEffect.Name.ToLower = Resources.GetStringValue("File_DestinationName_2").ToLower Then
                ' Since all slides share slide 1's sound name, checking slide 1 alone against the
                ' second file copied in Init covers every slide. The comparison also ignores case.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'Vérifier que la reponse donnée par l'utilisateur est bonne

            result.Score = 100
            ' The score is all or nothing, 0 or 100. No path above gives a partial score.
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                                        & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx

        Finally

            'Rétablir la visibilité du Ruban s'il a été ouvert à un moment 
            'ou au démarrage du pretest
            If Me.isInitialViewModified Then
                'Pour contourner des bugs d'affichage il faut sélectionner l'onglet initialement sélectionné
                If Me.isTabAnimationSelected Then
                    ' Unlike PreTest's Finally block, this one restores whenever the view was
                    ' modified, whether Test passed, failed a check or threw.
                    DirectCast(Me.tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        'Fin de la trace 
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        'Fin de la trace
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TESTCOMPLETE"
    ''' <summary>
    ''' After a non-Ok CommonTasks result, only the folder clearing for None and the settings
    ''' restore run. Otherwise it restores the presentation settings, closes the working file with
    ''' index 1 and any other files, restores the application settings, empties the working and
    ''' template folders, quits for hidden presentations and runs FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Commun TestComplete 
            Dim rslt = My.Component.TestComplete.CommonTasks(Resources)

            '----------------------------------------------------------------------
            'Traitement en fonction du résultat obtenu
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' On a save failure, the working and template folders are cleared before the
                ' application settings are restored. If clearing fails, RestoreParamApplication
                ' runs before the method returns.
                If rslt.ReadyState = ReadyState.EnuReadyState.None Then
                    'End tasks
                    Dim rsltClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If rsltClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rsltClose
                    End If
                End If

                ' Runs for every non-Ok CommonTasks result, so the settings from PreInit are put
                ' back before this early return.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rslt

            End If
            '----------------------------------------------------------------------

            'Restaurer les paramètres de la présentation si besoin
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer certains fichiers si besoin
            rslt = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result here returns before RestoreParamApplication and the folder clearing
            ' below are run.
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rslt
            End If

            'Restaurer les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Supprimez tous les fichiers restants dans le dossier de travail et le dossier "templates"
            rslt = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' The application settings are restored before the folders are emptied, so a failure
            ' here still leaves them restored.
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rslt
            End If


            'Au cas ou une presentation cachée aurait été ouverte on force 
            'la fermeture de l'application et le vidage des variables ppt
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tache finales
            rslt = My.Component.TestComplete.FinalTasks(Resources, Me.Paths)
            If rslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rslt
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'exception système
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                        & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU2x8520.enuExceptionNumber.AU2x8520_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        Finally
            ' Runs on every exit, including early returns and exceptions, so a later Test call in
            ' the same instance would find no presentation.
            Me.presentation = Nothing
        End Try

        'Fin de la trace
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete is reached only after FinalTasks returns Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
