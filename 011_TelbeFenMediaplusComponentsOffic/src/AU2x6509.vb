Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Constants
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
''' <summary>
''' Description of AU2x6509.
''' </summary>
Friend Class AU2x6509
    Inherits AssignedUnitModel

#Region "Declarations"

    Private userParameters As Tools.UserParameters
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Members after the first take consecutive values: PreInit_Error = 22492950, Init_Error =
    ''' 22492951, and so on up to TestComplete_Error = 22492955. Inserting a member in the middle
    ''' shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6509_PreInit_Error = 22492950
        AU2x6509_Init_Error
        AU2x6509_InitComplete_Error
        AU2x6509_PreTest_Error
        AU2x6509_Test_Error
        AU2x6509_TestComplete_Error
    End Enum

#End Region

#Region "Methods"

#Region "méthode Guid"

    ''' <summary>
    ''' Permet de fournir le Guid de l'unité
    ''' </summary>
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "propriétés"

    ''' <summary>
    ''' Propriété protégée retournant le composant Paths du projet.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Shadows hides the base member with this component's Paths type. The CType throws
            ' InvalidCastException if pioPaths holds an object of another type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "PreInit"

    ''' <summary>
    ''' Permet de faire un pré-init, initialisations ou autre. PreInit sera effectuée avant Init.
    ''' Notez que :
    ''' 1. PreInit est une méthode semblable à Initialize.
    ''' 2. Tous les PreInit seront appelés l'un après l'autre avant les PostInit.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim readyState As Base.AssignedUnit.ReadyState
        Dim exc As WindowsApplicationException
        Try

            ' Test si l'application Office est installée.
            readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Each early return calls FinTrace first, so every DebutTrace in a phase is matched by
            ' exactly one FinTrace on every exit path.
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If


            ' Test si une boite de dialogue est ouverte, auquel cas on l'invite à fermer ladite boite avant de continuer.
            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' On sauvegarde les paramètres utilisateurs.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' Tâches finales de préinit
            readyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

        Catch exc1 As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it keeps its own ErrorNumber.
            ' Every other exception is wrapped with this unit's phase number. Each phase follows
            ' the same pattern.
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch generalException As Exception
            exc = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base implementation is called only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Permet de faire une initialisation ou autres. Init sera effectuée une fois les méthodes PreInit appelées.
    ''' Notez que :
    ''' 1. InitComplete est une méthode semblable à Initialize.
    ''' 2. D'abord tous les PreInit seront appelés puis tous les Init et enfin tous les PostInit.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filesInfo As Base.Component.FileInfos
        Dim foldersInfo As Base.Component.FolderInfos

        Try

            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            foldersInfo = New Base.Component.FolderInfos
            foldersInfo.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the indexed Paths(Me.Resources). TestComplete
            ' passes the same expression to CloseAllFilesInJalralorFolders.
            foldersInfo.DestinationFolder = Me.Paths(Me.Resources)

            ' The same destination name key is read again to build the path given to Open and to
            ' PreTest.GetPresentation. The copied file and the opened file therefore stay the same
            ' file only while all of these use "File_DestinationName_1".
            filesInfo = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            foldersInfo.FileInfosList.Add(filesInfo)
            ' The copy must finish before Open, because the working file opened next is the copied
            ' destination file.
            Base.Component.FileSystem.FileCopy(foldersInfo, False)

            My.Component.ApplicationManager.Application.Activate()

            ' The arguments are ReadOnly = False, Untitled = False and WithWindow = True. The copy
            ' is opened editable under its own file name, so the later FileSave writes back to
            ' this copy. It also gets a window, which ActiveWindow needs here and in Test.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation. ActiveWindow is then
            ' the window Open just created.
            If Not (Me.presentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' This runs after the presentation is open and before the InitComplete save, using the
            ' parameters captured in PreInit.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Tâches finales d'init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch e As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch generalException As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc
        Finally
            foldersInfo = Nothing
            filesInfo = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Permet de faire une initialisation "complete", c'est à dire une fois toutes les autres initialisations effectuées. InitComplete sera effectuée une fois les méthodes Init appelées.
    ''' Notez que:
    ''' 1. InitComplete est une méthode semblable à Initialize.
    ''' 2. D'abord tous les PreInit seront appelés puis tous les Init et enfin tous les InitComplete.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Access to App and Presentation objects
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'Active Slide
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Sauvegarde du document pour consigner les paramétrages dans la présentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' FinalTasks runs after the save, so a non-Ok result here still leaves the saved
            ' working file on disk.
            Dim returnReadyState As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If returnReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReadyState
            End If

        Catch businesException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch generalException As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"


    ''' <summary>
    ''' Permet de faire une vérification  avant le test, c'est à dire que l'on teste si tous les prérequis sont conformes aux cas attendus. PreTest sera effectuée une fois les méthodes Init appelées.
    ''' Notez que :
    ''' 1. PreInit est une méthode semblable à Initialize.
    ''' 2. D'abord tous les PreInit seront appelés puis tous les Init et enfin tous les InitComplete.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes par les unité suivantes: 
            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' PreTest brings PowerPoint forward again before looking up the presentation, since
            ' the learner may have switched windows since InitComplete.
            My.Component.ApplicationManager.Activate(False)

            ' The working presentation is looked up again by the same destination file name used
            ' when copying. Later checks read Me.presentation.
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' La ou les balise(s) sont elles toujours présentes dans le document ?
            readyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks(Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch exc1 As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch generalException As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Permet d'effectuer le test proprement dit. Test sera effectuée une fois les méthodes PreTest appelées.
    ''' Notez que :
    ''' 1. Test est une méthode semblable à Initialize.
    ''' 2. D'abord tous les PreTest seront appelés puis tous les Test et enfin tous les PostTest.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim documentWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is created before any check, so every return path, including the COMException
        ' path, hands back a non-null Result.
        result = New Interfaces.AssignedUnit.Result()

        Try
            ' On récupère l'objet ActiveWindow de l'application.
            Try
                ' ActiveWindow throws a COMException when PowerPoint has no document window. That
                ' case is scored as a wrong view (0, response A) and returns Ok, so the attempt
                ' gets a score instead of an error.
                documentWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch comException As System.Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' The three checks run in a fixed order: notes master view, then landscape slides,
            ' then portrait notes pages. A learner with several mistakes only gets the message for
            ' the first failed check, A before B before C.
            If documentWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slides must stay landscape (msoOrientationHorizontal). Any other orientation scores
            ' 0 with response B.
            If presentation.PageSetup.SlideOrientation <> MsoOrientation.msoOrientationHorizontal Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Notes pages must be portrait (msoOrientationVertical). Any other orientation scores
            ' 0 with response C.
            If presentation.PageSetup.NotesOrientation <> MsoOrientation.msoOrientationVertical Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when all three checks pass; there is no partial score between 0
            ' and 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exc1 As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch generalException As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_Test_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        Finally
            ' The window reference is released on every exit, including the early returns inside
            ' the Try.
            documentWindow = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Permet de terminer le test proprement dit: suppression des fichiers de travail, fermerture du document de travail, etc... TestComplete sera effectuée une fois les méthodes Test appelées.
    ''' Notez que:
    ''' 1. TestComplete est une méthode semblable à Initialize.
    ''' 2. D'abord tous les Test seront appelés puis tous les PostTest et enfin tous les TestComplete.
    ''' 3. L'ordre est imprévisible.
    ''' </summary>
    ''' <returns>Code de retour et message d'erreur à traiter ultérieurement.</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Files in the folders are closed only for a Nok state. Other non-Ok states skip
                ' straight to restoring application parameters.
                If readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    ' If closing fails, its own state is returned instead of the state from
                    ' CommonTasks.
                    If readyStateClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateClose
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If


            ' Presentation parameters are restored before CloseWorkingFile, while the working
            ' presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme les autres fichiers s'il y en a.
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Application parameters are restored after the working and other files are closed,
            ' and before the folder sweep.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' This runs only after all files in the folders were closed with an Ok state.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch exc1 As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch generalException As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), generalException)
            exc.ErrorNumber = enuExceptionNumber.AU2x6509_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        Finally
            ' The field is cleared in Finally, so after TestComplete, whether it succeeded or
            ' threw, this instance no longer references the presentation.
            Me.presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
