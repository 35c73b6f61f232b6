' Drives one PowerPoint exercise through its phases, from checking the application to scoring and
' cleaning up. PreInit confirms PowerPoint is installed and no dialog box is open, then saves the
' user's application settings. Init copies the exercise file into the working folder, opens it and
' maximizes its window. InitComplete puts slide 1 in Normal view and saves. PreTest rechecks the
' open presentation, Test scores the view the learner has reached, and TestComplete restores the
' saved settings and closes files. userParameters and presentation carry state between phases, so
' the phases must run in that order.
Imports office = Microsoft.Office.Core
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Each override except Test returns the base implementation only after every one of its own checks
''' has returned Ok; Test builds its own Ok state instead.
''' </summary>
Friend Class AU2x8504
    Inherits AssignedUnitModel

#Region " ExceptionsNumbers "
    ''' <summary>
    ''' Each phase's catch-all handler puts its own value from this enum on the exception it wraps,
    ''' so the failing phase can be told from the ErrorNumber alone.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8504_preinit_error = 74531946
        AU2x8504_init_error = 74531947
        AU2x8504_initcomplete_error = 74531948
        AU2x8504_pretest_error = 74531949
        AU2x8504_test_error = 74531950
        AU2x8504_testcomplete_error = 74531951
    End Enum
#End Region

#Region "Accesseurs"
    'Utilisé pour récupérer les accesseurs non modifiés de la classe CAU.
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so every Me.Paths in this class reads and
    ''' writes pioPaths. Calls such as Me.Paths(MyBase.Resources) go through the default member of
    ''' the Paths type and yield the working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Variables locales à l'executable "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then used by Init, and restored from in
    ''' TestComplete. If PreInit returns before reaching the save, this field stays Nothing for the
    ''' later phases.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set by openFile in Init and read by every later phase. Init allows for openFile returning
    ''' Nothing. The Finally block of TestComplete resets it to Nothing.
    ''' </summary>
    Private presentation As Ppt.Presentation = Nothing
#End Region

#Region " Phase 2 - PreInit "
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first ReadyState that is not Ok, so a
    ''' missing application is reported before an open dialog box. CommonTasks and
    ''' SaveParamApplication return nothing that is checked here.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Test
            Dim returnPreInit As ReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            ' Every early return calls FinTrace first, so the trace opened by DebutTrace is always
            ' closed, whichever exit is taken.
            If returnPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnPreInit
            End If

            'Test
            returnPreInit = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If returnPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnPreInit
            End If

            'Exécution des tâches préliminaires communes à toutes les UA2 de PowerPoint
            Dim strTmpProcessName As String = MyBase.Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(strTmpProcessName, MyBase.Resources, Me.Paths, Nothing)

            'Sauvegarde des parametres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

            'Exécution des tâches finales
            returnPreInit = My.Component.PreInit.FinalTasks(MyBase.Resources)
            If returnPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnPreInit
            End If
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its error number, so it is rethrown
            ' unchanged with its original stack.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once, numbered for this phase and logged before it is
            ' thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_preinit_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try

        ' Si aucune alerte n'est survenue, instruction par défaut.
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the installation, dialog-box and final-task checks all returned Ok.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Phase 3 - Init "

    ''' <summary>
    ''' Declared outside the Try so the Finally block can clear it on every exit, including the
    ''' early return.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myFileInfos As BaseComponent.FileInfos

        Try
            'Exécution des tâches communes à toutes les UA2 Office (AU0xxx)
            Dim returnInit As ReadyState = My.Component.Init.CommonTasks(MyBase.Resources, Me.Paths)
            If returnInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnInit
            End If

            'Copie des fichiers nécessaires à l'activité dans le dossier de travail de l'activité
            Dim myFolderInfos As New BaseComponent.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(MyBase.Resources)}
            myFileInfos = New BaseComponent.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            BaseComponent.FileSystem.FileCopy(myFolderInfos, False)


            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()
            'PowerPoint version 2007 ou supérieure
            'Ouverture du fichier de travail
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", MyBase.Resources, Me.Paths)
            'Agrandissement de la fenêtre du fichier de travail 
            If Me.presentation IsNot Nothing Then
                ' Skipped when openFile returns Nothing, so the window state is only changed when
                ' a presentation was actually opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
            End If

            'Positionnement par défaut des paramètres utilsiateurs
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Exécution des tâches générales associée à la phase d'initialisation.
            My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths, Me.userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_init_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Runs on success, on the early return and on both exception paths.
            myFileInfos = Nothing
        End Try


        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only if Init.CommonTasks returned Ok. The result of Init.FinalTasks is not
        ' checked.
        Return MyBase.Init()
    End Function
#End Region

#Region " Phase 4 - InitComplete "

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The file is left showing slide 1 in Normal view and is saved in that state before the
        ' learner starts. Test gives 0 for Normal view, so the learner must switch views to score.
        Try
            'Traitement spécifique à la phase d'initialisation de l'exercice

            'Affichage slide en mode normal 
            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(Ppt.PpViewType.ppViewNormal, 1, True) 'La sélection du mode d'affichage s'effectue ici afin de ne pas avoir à le déplacer dans le fichier de test


            'Sauvegarde du fichier de test et maintien du mode d'affichage
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Instruction finale commune à toutes les AU2 de PowerPoint
            Dim returnInitComplete As ReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Me.Paths)
            ' Only the final task's ReadyState can stop this phase early. CommonTasks and
            ' ActiveSlide signal a problem only by throwing.
            If returnInitComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnInitComplete
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's; the initcomplete ErrorNumber is what tells
            ' the two phases apart.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_initcomplete_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Phase 5 - PreTest "

    ''' <summary>
    ''' Each check runs only if the previous one returned Ok. The order is common tasks, getting the
    ''' test presentation, checking it is in front, the tag check, the slide check and the final
    ''' tasks. The first check that is not Ok is returned.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest") 'Instruction obligatoire

        Try

            'Eléments communs à toutes les UA2 Office
            Dim returnPreTest As ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' Stops before the application is brought to the front, so a failed common check
            ' leaves the window order as it was.
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation de test.
            returnPreTest = My.Component.PreTest.GetPresentation(MyBase.Resources, Me.Paths, Me.presentation, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation is given the same destination file name that Init copied and opened.
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

            'Vérification que le fichier de test soit ouvert au premier plan 
            returnPreTest = My.Component.PreTest.IsPresentationActive(MyBase.Resources, presentation)
            ' The tag and slide checks below both run against this presentation, so it must be
            ' confirmed active first.
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

            'Vérificaiton des objet du fichier de test
            'Vérification présence du texte 
            returnPreTest = My.Component.PreTest.TagOk(MyBase.Resources, Me.presentation)
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

            ' Runs only after TagOk has passed, so a slide-count problem is reported only for a
            ' file whose tag is already right.
            returnPreTest = My.Component.PreTest.SlidesOk(MyBase.Resources, Me.presentation, 5)
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

            'Tache finale du prétest
            returnPreTest = My.Component.PreTest.FinalTasks(MyBase.Resources)
            If returnPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnPreTest
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_pretest_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all six checks returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Phase 6 - Test "
    ''' <summary>
    ''' Returns Ok on every path that does not throw; the outcome of the exercise is carried only in
    ''' result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' déclaration 
        Dim lstrViewName As String = String.Empty
        ' Set to Nothing in the Finally block whatever path is taken.
        Dim oDocWin As Ppt.DocumentWindow = Nothing
        Dim commonTools As Tools.Common = New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test") 'Instruction obligatoire

        ' Replaces whatever Result the caller passed in, so no score from an earlier run can
        ' remain.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        '---- 1 - test mode diaporama ----
        Try
            ' A running slide show is checked first and ends the test at 0. If the application
            ' caption starts with Var_CaptionModeLecture, the name shown is Var_View4, otherwise
            ' Var_View1. That name replaces "#1" in the Html_Response_B template. For example, if
            ' Var_View1 resolves to "Slide Show", the message shows "Slide Show" where "#1" stood.
            If commonTools.getSlideShowWindowPresentation(Me.presentation) IsNot Nothing Then
                If My.Component.ApplicationManager.Application.Caption.StartsWith(MyBase.Resources.GetStringValue("Var_CaptionModeLecture")) Then
                    lstrViewName = MyBase.Resources.GetStringValue("Var_View4")
                Else
                    lstrViewName = MyBase.Resources.GetStringValue("Var_View1")
                End If

                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B").Replace("#1", lstrViewName)
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '---- 2 - test mode Outline ----
            ' PPT 2007 ou supérieur
            oDocWin = Me.presentation.Windows(1)
            ' Outline view is found from the pressed state of the ribbon button, not from the
            ' pane's ViewType. oDocWin is the presentation's first window, since the Windows
            ' collection starts at 1, and the later checks use it.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint") Then
                lstrViewName = MyBase.Resources.GetStringValue("Var_ViewOutline")
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B").Replace("#1", lstrViewName)
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '---- 3 - test mode diapositive ----

            If oDocWin.ActivePane.ViewType = Ppt.PpViewType.ppViewSlide Or _
                oDocWin.ActivePane.ViewType = Ppt.PpViewType.ppViewThumbnails Then
                ' Slide and thumbnail views get the fixed Html_Response_SRF message rather than
                ' the "#1" template.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '---- 4 - test Trieuse ----
            '---- 5 - test Diapositives ----
            '---- 6 - test Annotations ----     
            If oDocWin.ActivePane.ViewType <> Ppt.PpViewType.ppViewSlideMaster And _
               oDocWin.ActivePane.ViewType <> Ppt.PpViewType.ppViewMasterThumbnails Then

                ' This block is reached only when the active pane is neither the slide master nor
                ' master thumbnails. Any view type not listed, such as ppViewNormal, falls to Case
                ' Else, and its empty name turns "#1" into nothing. For a pane in
                ' ppViewSlideSorter the message names Var_View2.
                Select Case oDocWin.ActivePane.ViewType
                    Case Ppt.PpViewType.ppViewHandoutMaster
                        lstrViewName = MyBase.Resources.GetStringValue("Var_View6")
                    Case Ppt.PpViewType.ppViewNotesMaster
                        lstrViewName = MyBase.Resources.GetStringValue("Var_View7")
                    Case Ppt.PpViewType.ppViewNotesPage
                        lstrViewName = MyBase.Resources.GetStringValue("Var_View3")
                    Case Ppt.PpViewType.ppViewSlideSorter
                        lstrViewName = MyBase.Resources.GetStringValue("Var_View2")
                    Case Ppt.PpViewType.ppViewPrintPreview
                        lstrViewName = MyBase.Resources.GetStringValue("Var_PrintPreview")
                    Case Else
                        lstrViewName = String.Empty
                End Select
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B").Replace("#1", lstrViewName)
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Affichage du score
                result.Score = 100
                ' Slide master or master thumbnails are the only views that give 100. This branch
                ' has no return of its own, so control goes through the Finally block to the final
                ' Ok.
                result.Message = MyBase.Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_test_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally
            ' Runs on every exit, including the four early returns that give a score of 0.
            oDocWin = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " Phase 7 - TestComplete "

    ''' <summary>
    ''' If CommonTasks is not Ok, the application settings are restored before returning. When its
    ''' state is None, files in the working and template folders are closed first, and a failure
    ''' there is returned instead. On the Ok path the order is: restore presentation settings, close
    ''' the working file, close other files, restore application settings, close files in the
    ''' folders, quit for a hidden presentation, then FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete") 'Instruction obligatoire

        Try
            'Tests communs à toutes les UA2 de PowerPoint
            Dim returnTestComplete As ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)

            'Arrêt si erreur
            If returnTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' fermeture des fichiers en mode caché 
                If returnTestComplete.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Used only in the None case, so that its failure can be returned instead of
                    ' the CommonTasks state.
                    Dim returnTestComplete2 As ReadyState
                    ' Takes the working folder from the Paths default member and the template
                    ' folder from TemplateFolder, both resolved through Resources.
                    returnTestComplete2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    ' vérification de la bonne execution de l'instruction 
                    If returnTestComplete2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' The settings are restored here as well, so this early exit does not
                        ' leave them unrestored.
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnTestComplete2
                    End If
                End If

                'Restauration des paramètres de l'application
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the state from CommonTasks even when the folder clean-up in the None
                ' case succeeded.
                Return returnTestComplete
            End If

            ''---- Restaurer ----
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermer le document actif sans enregistrer
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            'fermer les documents sans enregistrer 
            returnTestComplete = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' A failure to close other files returns before the application settings are restored
            ' a few lines below.
            If returnTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnTestComplete
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'fermer les documents en mode caché dans le dossier file activité
            returnTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            ' This check runs after the application settings are restored, so a failure here
            ' leaves them restored.
            If returnTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnTestComplete
            End If

            'Méthode pour quitter l'appli si présentation cachée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Exécution des tâches propres à cette Assigned Unit
            returnTestComplete = My.Component.TestComplete.FinalTasks(MyBase.Resources, Me.Paths)
            If returnTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnTestComplete
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x8504_testcomplete_error
            Trace.TraceError("Error : " & myException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        Finally
            ' Cleared on every outcome, so if a phase ran after this one it would find no
            ' presentation.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after CloseOtherFiles, the folder clean-up and FinalTasks have all returned
        ' Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
