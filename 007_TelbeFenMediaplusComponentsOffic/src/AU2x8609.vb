Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.PowerPoint.Application
Imports Microsoft.Office.Interop.Powerpoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Friend Class AU2x8609
    Inherits AssignedUnitModel
#Region "Enum"
    ''' <summary>
    ''' There is one error number per lifecycle phase, with consecutive values from 74532135 to
    ''' 74532140. A wrapped exception carries the number of its phase, so a logged error identifies
    ''' both this unit and the phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8609_preinit_error = 74532135
        AU2x8609_init_error = 74532136
        AU2x8609_initcomplete_error = 74532137
        AU2x8609_pretest_error = 74532138
        AU2x8609_test_error = 74532139
        AU2x8609_testcomplete_error = 74532140
    End Enum
#End Region
#Region "Variables"
    ''' <summary>
    ''' These settings are captured in PreInit before the exercise file is opened and restored in
    ''' TestComplete. They stay Nothing if PreInit returned before SaveParamApplication ran.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Init sets this from openFile, and it may be Nothing there. The Finally in TestComplete
    ''' clears it on every exit.
    ''' </summary>
    Private presentation As Presentation = Nothing
#End Region
#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region
#Region "Fonctions"
    Public Sub New()
    End Sub

#End Region
#Region "Overrides de IAssigedUnit"
    ''' <summary>Fonction de préInit d'une unité affectée (vérifie l'état du client et crée les pré-requis nécessaires)</summary>
    ''' <returns>True si tout s'est bien passé</returns>
    ''' <remarks>Une erreur critique doit provoquer une exception pour s'avoir traitée au niveau supérieur.
    ''' Le True ou False est utilisé pour empêcher l'application de poursuivre le traitement et dans ce cas, un message (peut-être 
    ''' personnalisé) doit être affiché à l'apprenant. Il n'y a pas de catch dans cette fonction afin de laisser le niveau supérieur 
    ''' gérer la remontées des erreurs comme il le souhaite.</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The checks run in a fixed order: installation, then open dialog boxes, then the common
        ' tasks, then the settings snapshot, then the final tasks. Any non-Ok state goes back to
        ' the caller unchanged so the caller can show its message.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim etat As ReadyState
            etat = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etat
            End If

            etat = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etat
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' The learner's settings are saved after the readiness checks pass but before Init
            ' opens or changes anything. This ordering ensures TestComplete restores the learner's
            ' own values.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            etat = My.Component.PreInit.FinalTasks(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etat
            End If

        Catch excep As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw,
            ' which keeps their stack trace and error number. Only the end trace is written here.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch excp As Exception
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown, so callers only ever see WindowsApplicationException.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_preinit_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only after every check above has returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Fonction d'Init d'une unité affectée (crée les environnements de l'unité)</summary>
    ''' <returns>true si tout s'est bien passé</returns>
    ''' <remarks>Une erreur critique doit provoquer une exception pour s'avoir traitée au niveau supérieur.
    ''' Le true ou false est utilisé pour empêcher l'application de poursuivre le traitement et dans ce cas, un message (peut-être 
    ''' personnalisé) doit être affiché à l'apprenant. Il n'y a pas de catch dans cette fonction afin de laisser le niveau supérieur 
    ''' gérer la remontées des erreurs comme il le souhaite.</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim roFileInfos As FileInfos

        Try
            Dim etat As ReadyState
            etat = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return etat
            End If

            Dim roFolderInfos As FolderInfos = New FolderInfos()
            roFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' This destination folder is also the first folder that TestComplete passes to
            ' CloseAllFilesInJalralorFolders.
            roFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            roFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            roFolderInfos.FileInfosList.Add(roFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(roFolderInfos, False)

            ' PowerPoint is activated before the copy is opened. ActiveWindow is only touched
            ' below when openFile returned a presentation.
            My.Component.ApplicationManager.Application.Activate()
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' This runs after the file is open. Its counterpart, RestoreParamPresentation, runs in
            ' TestComplete while the working file is still open.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch excp As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_init_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex
        Finally
            ' The file descriptor is released on every exit, including the early return and the
            ' exception paths.
            roFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>Fonction d'InitComplete d'une unité affectée (Réalise tout ce dont l'activité de l'unité affectée a besoin avant de se lancer)</summary>
    ''' <returns>true si tout s'est bien passé</returns>
    ''' <remarks>Une erreur critique doit provoquer une exception pour s'avoir traitée au niveau supérieur.
    ''' Le true ou false est utilisé pour empêcher l'application de poursuivre le traitement et dans ce cas, un message (peut-être 
    ''' personnalisé) doit être affiché à l'apprenant. Il n'y a pas de catch dans cette fonction afin de laisser le niveau supérieur 
    ''' gérer la remontées des erreurs comme il le souhaite.</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' The opened copy is saved through the FileSave ribbon command once CommonTasks has
            ' run on it, before FinalTasks.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim etat As ReadyState
            etat = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return etat
            End If

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch excp As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_initcomplete_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>Fonction de pretest d'une unité affectée (vérifie l'état du client avant le test de l'unité)</summary>
    ''' <returns>true si tout s'est bien passé</returns>
    ''' <remarks>Une erreur critique doit provoquer une exception pour s'avoir traitée au niveau supérieur.
    ''' Le true ou false est utilisé pour empêcher l'application de poursuivre le traitement et dans ce cas, un message (peut-être 
    ''' personnalisé) doit être affiché à l'apprenant. Il n'y a pas de catch dans cette fonction afin de laisser le niveau supérieur 
    ''' gérer la remontées des erreurs comme il le souhaite.</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim etat As ReadyState
            etat = My.Component.PreTest.CommonTasks(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If

            My.Component.ApplicationManager.Activate(False)
            ' The working copy is located by the same File_DestinationName_1 key that Init used to
            ' open it.
            etat = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If

            etat = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If

            etat = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If

            etat = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If

            etat = My.Component.PreTest.FinalTasks(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etat
            End If
        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch excp As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_pretest_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>Fonction de test d'une unité affectée (vérifie de l'unité a été traitée correctement)</summary>
    ''' <param name="result">Une instance de classe Result dont il faut affecter score et message.
    ''' Score : Un pourcentage représentatif de la réussite de l'unité (de 0 à 100). La récupération de la note finale de la leçon se fait en prenant la note de la dernière AU affectée.
    ''' Message : Doit contenir le message à afficher en cas d'erreur (ou le message de félicitations)</param>
    ''' <returns>true si tout s'est bien passé</returns>
    ''' <remarks>Les deux cas d'erreurs doivent passer par le return "false" avec un message au niveau supérieur 
    ''' personnalisé affiché à l'apprenant.</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result is always replaced with a new instance, so whatever the caller passed
        ' in is discarded. Unless an exception is thrown, every exit sets Score to exactly 0 or
        ' 100.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Scoring reads whether the FileDocumentEncrypt ribbon control is pressed in the
            ' running PowerPoint instead of inspecting the file. The result therefore depends on
            ' the exercise presentation being the one in focus, which PreTest checks through
            ' IsPresentationActive before Test runs.
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileDocumentEncrypt") Then
                ' A wrong answer is a graded outcome and not a failure of the step, so this branch
                ' scores 0 and still returns Ok. The message comes from the Html_Response_SRF
                ' resource.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                ' This branch returns early, so the trace is tagged with the message key and the
                ' closing "Ok" trace is never written.
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.resources.HtmlWellDone
            End If

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch excp As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_test_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>Fonction de testcomplete d'une unité affectée (vérifie de l'unité a été traitée correctement)</summary>
    ''' <returns>true si tout s'est bien passé</returns>
    ''' <remarks>Une erreur critique doit provoquer une exception pour s'avoir traitée au niveau supérieur.
    ''' Le true ou false est utilisé pour empêcher l'application de poursuivre le traitement et dans ce cas, un message (peut-être 
    ''' personnalisé) doit être affiché à l'apprenant. Il n'y a pas de catch dans cette fonction afin de laisser le niveau supérieur 
    ''' gérer la remontées des erreurs comme il le souhaite.</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim etat As ReadyState
            etat = My.Component.TestComplete.CommonTasks(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'On vérifie si on n'est pas dans un cas degradée
                If etat.ReadyState = ReadyState.EnuReadyState.None Then
                    ' When CommonTasks reports No, the files in the working and template folders
                    ' are closed first. If that closing fails, the application settings are restored
                    ' and its own state is returned so the learner sees the closing error.
                    Dim status As ReadyState
                    status = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If status.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        'Si cette tache ne s'est pas executée correctement, on retourne no afin d'avoir les 
                        'messages d'erreur de ces taches.
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return status
                    End If
                End If

                ' Restoring is skipped when PreInit never captured any settings.
                If Not Me.userParameters Is Nothing Then
                    My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                End If

                'on ferme le fichier solution,seulement si il n'y a pas d'erreur daans le cas contraire, 
                'on ne le ferme pas afin de retourner lerreur de fermeture à l'utilisateur
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' The original CommonTasks state is returned, not Ok, even after the cleanup. On
                ' this path the presentation settings are not restored and CloseWorkingFile is not
                ' called.
                Return etat
            End If

            ' Presentation settings are restored while the working file is still open, and only
            ' then is it closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            etat = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etat
            End If

            ' This line is reached only when CloseOtherFiles returned Ok. An early return above
            ' leaves the application settings as the exercise left them.
            My.Component.TestComplete.RestoreParamApplication(Me.UserParameters)

            ' The folder cleanup runs after the settings are restored, so a failure here is
            ' returned with the learner's settings already back.
            etat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etat
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            etat = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etat
            End If

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch excp As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), excp)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8609_testcomplete_error)
            Trace.TraceError("Error : " & ex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex
        Finally
            ' The presentation reference is dropped on every exit, whether the method returns
            ' normally, returns early or throws.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
