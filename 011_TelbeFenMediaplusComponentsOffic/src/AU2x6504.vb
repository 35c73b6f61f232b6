' Grades a PowerPoint exercise: the candidate passes only if the working presentation is left in
' slide master or master thumbnails view. The class runs as a chain of phase overrides. PreInit
' checks the application and saves its settings. Init copies the template file into the candidate
' folder and opens it. InitComplete sets normal view on slide 1 and saves. PreTest validates the
' file. Test scores the active pane's view. TestComplete restores settings and closes files. The
' fields userParameters and presentation carry state from one phase to the next, so the phases
' depend on being called in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Each phase method opens a trace with DebutTrace and closes it with FinTrace on every exit path,
''' including early returns and rethrows. Keep that pairing when adding a new return or catch
''' branch.
''' </summary>
Friend Class AU2x6504
    Inherits AssignedUnitModel

    Public Sub New()
    End Sub

#Region "Variables privées"
    ''' <summary>
    ''' PreInit fills this from the application settings, and Init adds presentation settings to it.
    ''' TestComplete reads it back to restore both. It stays Nothing if PreInit returned before
    ''' SaveParamApplication ran.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Init sets this when the working copy is opened. InitComplete, PreTest and Test use it.
    ''' TestComplete's Finally block resets it to Nothing on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' One error number per phase, assigned when a phase wraps an exception that is not already a
    ''' WindowsApplicationException. Exceptions of that type are rethrown unchanged and keep their
    ''' own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6504_PreInit_Error = 22492919
        AU2x6504_Init_Error = 22492920
        AU2x6504_InitComplete_Error = 22492921
        AU2x6504_PreTest_Error = 22492922
        AU2x6504_Test_Error = 22492923
        AU2x6504_TestComplete_Error = 22492924
    End Enum
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint-specific type over the inherited pioPaths field.
    ''' Paths(Resources) is the candidate folder: it is the copy destination in Init and the first
    ''' folder closed in TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As V2013.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "IPhasable Implementation"

    ''' <summary>
    ''' Runs the checks in order and returns the first non-Ok state unchanged, so later steps are
    ''' skipped. The results of CommonTasks and SaveParamApplication are not checked; only
    ''' exceptions from them stop the phase.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim loReadyState As ReadyState

            ' Vérification que l'applicatif (Powerpoint) est installé sur le poste du candidat  
            loReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If PowerPoint is missing, this returns without checking dialogs or saving any
            ' settings, so userParameters stays unset.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            ' Vérification que toutes les fenêtres de dialogue sont fermées 
            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            ' Taches communes aux unité 
            My.Component.PreInit.CommonTasks((Resources.ApplicationProcessName), Resources, Paths)

            ' sauvegarde des paramètres propres à l'application  
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' Taches communes aux unité 
            loReadyState = My.Component.PreInit.FinalTasks(Resources)
            ' userParameters has already been assigned when FinalTasks runs, so a failure here
            ' returns with the settings still held in the field.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException
            ' The framework's own exception type is rethrown as is, so the ErrorNumber set deeper
            ' down is not overwritten.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and the original as
            ' inner exception, logged with Trace.TraceError, and thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_PreInit_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all three checked states were Ok; the base class supplies the returned
        ' state.
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Prepares the candidate's working copy: common tasks first, then copying the template file,
    ''' opening it in PowerPoint, and saving the presentation settings into userParameters.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lofilesInfos As FileInfos
        Dim lofoldersInfos As FolderInfos
        Try
            ' Taches communes aux unité 
            Dim lorReadyState As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            ' A non-Ok common state returns before any file is copied or opened.
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return lorReadyState
            End If

            ' copie du fichier modèle dans le répertoire candidat   
            lofoldersInfos = New FolderInfos
            ' A single file is copied: File_SourceName_1 from the source folder becomes
            ' File_DestinationName_1 in Paths(Resources). That same destination name is opened
            ' below and looked up again in PreTest.
            lofoldersInfos.SourceFolder = Paths.SourceFilePath
            lofoldersInfos.DestinationFolder = Paths(Resources)
            lofilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lofoldersInfos.FileInfosList.Add(lofilesInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lofoldersInfos, False)

            ' permet la reprise par la mise a disposition du fichier dans un etat deja modifie  
            ' revient sur l'application 
            My.Component.ApplicationManager.Application.Activate()

            ' ouverture du fichier ppt  
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' If Open returns Nothing, the window is not maximized and Init still goes on to save
            ' settings and run FinalTasks.
            If Not (presentation Is Nothing) Then
                ' Fenêtre maximisée 
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' sauvegarde des paramétres propres à la présentation active  
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Taches communes aux unité 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_Init_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' The Finally block clears both locals on every exit, including the early return and
            ' both rethrows.
            lofoldersInfos = Nothing
            lofilesInfos = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached after FinalTasks, whose state is not checked here.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Puts the freshly opened presentation into its starting state for the candidate: common tasks
    ''' on the presentation, normal view on slide 1, then a save.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Taches communes aux unité 
            My.Component.InitComplete.CommonTasks(presentation)

            ' positionnement sur le diapo 1 en mode normal 
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Runs PowerPoint's built-in Save command after the view and slide are set, so the
            ' saved working file holds this starting state.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only FinalTasks can turn this phase into a non-Ok state; the steps before it report
            ' problems only by throwing.
            Dim lorReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lorReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_InitComplete_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned, so each check relies on
    ''' the earlier ones having passed. For example, TagOk and SlidesOk only run after
    ''' GetPresentation and IsPresentationActive returned Ok for the presentation field.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim lorReadyState As ReadyState

            ' Taches communes aux unité 
            lorReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' Taches propres a cette unite 
            ' mise au premier plan de l'application
            My.Component.ApplicationManager.Activate(False)

            ' Renvoi l'existence du fichier et sa forme AU_xxx_xxx 
            ' Met le contenu dans prs & renvoi True si prs<>nothing 
            lorReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' appelle IsPresentationActive ds component.test 
            lorReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' test si la présentation a été modifiée par le candidat  
            lorReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' Verification de l'etat du document & structure doc 
            lorReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' Taches communes aux unité 
            lorReadyState = My.Component.PreTest.FinalTasks(Resources)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_PreTest_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all five checked states were Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the view of the presentation's first window. Slide master and master thumbnails score
    ''' 100. A running slide show, slide or thumbnails panes, and every other view score 0 with a
    ''' message naming the problem.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim lstrViewName As String = String.Empty
        Dim lowSlideShowWindowPresentation As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        ' Création de la classe Common  
        Dim conmmon As Tools.Common = New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The parameter is ByRef, so the caller's variable receives this new Result. Each exit
        ' below that returns normally sets its Score and Message.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result    ' Créer l'objet résultat 

        Try
            ' Vérifie l'état de la fenêtre de diapo
            ' Traite le cas du mode Diaporama
            If Not (conmmon.getSlideShowWindowPresentation(presentation) Is Nothing) Then
                ' A slide show window is checked before Windows.Item(1) is read. The caption
                ' prefix decides which view name replaces #1: Var_View4 when the caption starts
                ' with Var_CaptionModeLecture, otherwise Var_View1.
                If My.Component.ApplicationManager.Application.Caption.StartsWith(Resources.GetStringValue("Var_CaptionModeLecture")) Then
                    lstrViewName = Resources.GetStringValue("Var_View4")
                Else
                    lstrViewName = Resources.GetStringValue("Var_View1")
                End If

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", lstrViewName)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Contrôle de valeur
            ' Teste le résultat 
            lowSlideShowWindowPresentation = presentation.Windows.Item(1)
            ' Windows.Item(1) is the first document window, since PowerPoint collections start at
            ' 1. A slide or thumbnails pane gets Html_Response_A, which carries no view name.
            If (lowSlideShowWindowPresentation.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide) Or (lowSlideShowWindowPresentation.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only slide master and master thumbnails panes skip this block and reach the score of
            ' 100. For example, a notes page pane sets the name from Var_View3, that text replaces
            ' #1 in Html_Response_B, and the score stays 0.
            If Not (lowSlideShowWindowPresentation.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideMaster Or lowSlideShowWindowPresentation.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewMasterThumbnails) Then
                Select Case lowSlideShowWindowPresentation.ActivePane.ViewType
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster
                        lstrViewName = Resources.getStringValue("Var_View6")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster
                        lstrViewName = Resources.GetStringValue("Var_View7")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesPage
                        lstrViewName = Resources.GetStringValue("Var_View3")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline
                        lstrViewName = Resources.GetStringValue("Var_ViewOutline")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter
                        lstrViewName = Resources.GetStringValue("Var_View2")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview
                        lstrViewName = Resources.GetStringValue("Var_PrintPreview")
                    ' A pane type not listed here leaves the name empty, so #1 is replaced by
                    ' nothing in the message.
                    Case Else
                        lstrViewName = String.Empty
                End Select

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", lstrViewName)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the active pane is ppViewSlideMaster or ppViewMasterThumbnails.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_Test_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally
            ' libération des variables 
            lowSlideShowWindowPresentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every normal exit of Test returns Ok. Pass or fail is carried only by result.Score, not
        ' by the ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes what Init set up, in order: presentation settings, the working file, other
    ''' presentations, application settings, files in the candidate and template folders, and the
    ''' application itself if only hidden presentations remain. Then it runs FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lorReadyState As ReadyState

            ' Taches communes aux unité 
            lorReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A cancelled task still closes every file in the working and template folders
                ' first. If that close fails, application parameters are restored and its state is
                ' returned.
                If lorReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim loCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If loCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loCloseReadyState
                    End If
                End If

                ' Any non-Ok common state other than a successful None close skips all other
                ' closing. Only the application settings are restored before that state is
                ' returned.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            ' Taches communes aux unité 
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' fermeture du workingFile  
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres presentations   
            lorReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure closing other presentations returns before the application settings are
            ' restored or the folder files are closed.
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            ' Application settings are restored after the working and other presentations are
            ' closed, and before files in the candidate and template folders are closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' fermeture des fichiers des autres unités qui auraient été ouvertes par le candidat 
            lorReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            ' fermeture de l'application est l'unité n'est associée qu'à des présentations hidden.   
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches communes aux unité 
            lorReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If lorReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x6504_TestComplete_Error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        Finally
            ' Runs on every exit, including early returns and rethrows, so the presentation
            ' reference is cleared whenever this phase ends; only a new Init assigns it again.
            presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after FinalTasks returned Ok.
        Return MyBase.TestComplete

    End Function
#End Region

End Class
