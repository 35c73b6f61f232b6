Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Class AU2x8118
    Inherits AssignedUnitModel

#Region " Membres "

    ' Informations envoyées par le client au moment de l'initialisation
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' This holds the working presentation from Init until TestComplete sets it back to
    ''' Nothing.
    ''' </summary>
    Private presentation As Presentation = Nothing
#End Region

#Region " propriétés "
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so only code that goes through this class gets this typed
    ''' view of pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Phases d'exécution "

    ''' <summary>
    ''' Pré-initialisation
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            '1 ere étape vérifier si l'application powerpoint est installée
            Dim temporaryState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Every check returns its non-Ok state at once. The later steps and MyBase.PreInit
            ' are then skipped.
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called on every exit path, including returns and throws, so it
                ' always pairs with the DebutTrace above.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return temporaryState
            End If

            ' 2ème vérifier si aucune boite de dialogue est ouverte pour ne pas bloquer le déroulement du programme
            temporaryState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return temporaryState
            End If

            'arreter les processus powerpoint
            'sauvegarde des paramètres de outils\options sous powerpoint
            'mettre à jour le registre les paramètres  sécurité de powerpoint
            'fermer toutes les applis de mediaplus client et mon Espace formation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' 4ème étape sauvegarder les paramètres utilisateur de PowerPoint
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'rediriger les fichiers pendant preinit
            temporaryState = My.Component.PreInit.FinalTasks(Resources)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return temporaryState
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception

            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_preinit_error
            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wAppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d''initialisation
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim myCopyFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Try
            ' 7ème étape vérifier si le fichier à dupliquer existe.
            ' 8 ème étape Vérifier si les fichiers à sauvegarder existe
            ' 9 ème étape Dupliquer le fichier à utiliser et sauvegarder les fichiers à conserver.
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return state
            End If

            'Construction des répertoires et Copie du fichier d'origine
            Dim copyFolders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, _
                                                                                       .DestinationFolder = Paths.WorkingFolder(Resources)}
            myCopyFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                    Resources.GetStringValue("File_DestinationName_1"))
            copyFolders.FileInfosList.Add(myCopyFile)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolders, False)

            'Recupération du powerpoint cible
            My.Component.ApplicationManager.Application.Activate()
            ' The field set here is read by InitComplete, PreTest and Test, and cleared in
            ' TestComplete.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is maximized only when the file opened. SaveParamPresentation and
            ' FinalTasks still run when presentation is Nothing.
            If presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            'Save Param Presentation
            My.Component.Init.SaveParamPresentation(userParameters)
            'given function presentation password 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception

            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_init_error
            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wAppEx
        Finally
            myCopyFile = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        ' MyBase.Init is reached only when every step above succeeded. Early returns and
        ' exceptions bypass it.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            '< step specifiques à la classe >
            'lock the Macro vba pour empecher l'affichage der message popup lors de l'utilisation de la macro
            'unlock presentation
            'ouverture du template
            'lock ppt macro vba
            My.Component.InitComplete.CommonTasks(presentation)

            '< given function line Activeslide>
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

            '<spécifique, can try saving several times to avoid echec due to PowerPoint>
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception

            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_initcomplete_error
            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wAppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' 23 - Constante du pack Test
            Dim temporaryState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

            'activation du client pour la phase du test
            My.Component.ApplicationManager.Activate(False)

            'recuperation du fichier à tester
            temporaryState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

            temporaryState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

            'avant de tester si le fichier est un fichier jalralor ou non il faut d'abord tester que le fichier a été ouvert par l'utilitiare jalralor.
            temporaryState = My.Component.PreTest.TagOk(Resources, presentation)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

            'tester si le fichier contient un nombre de diapositives suffisant
            temporaryState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

            temporaryState = My.Component.PreTest.FinalTasks(Resources)
            If temporaryState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return temporaryState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_pretest_error

            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        result = New AssignedUnit.Result()

        Try

            'check if it A4 page
            If presentation.PageSetup.SlideSize <> Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeA4Paper Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                ' A wrong slide size still returns Ok. Ok means the test ran, not that the
                ' candidate passed, and the score carries the outcome.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 for A4, 0 for any other slide size.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_test_error

            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            'Verifie si le Client et Mon Espace Formation ont été fermés par le candidat: dans ce cas l'administrateur ferme les programmes.
            'Puis restaure les parametres d'environnement de l'utilisateur (process, registre entrée clavier)
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only ErrorType1 closes the files in the working and template folders first.
                ' Other non-Ok states skip that and go straight to restoring the application
                ' settings.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim tempState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If tempState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return tempState
                    End If
                End If
                ' This restores the application settings that were saved in PreInit. If
                ' PreInit ended before SaveParamApplication, userParameters is still Nothing
                ' here.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' The state from CommonTasks is returned even after cleanup has succeeded, so
                ' the failure still reaches the caller.
                Return state
            End If

            'rétablir les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            'fermeture du document de travail et Sauvegarder sous
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all documents exepted working file
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication, so the application
            ' settings are not restored on this path.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Restore parameters application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Close all files in jalralor folders
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A failure here returns after the application settings were restored, but before
            ' QuitAppForHiddenPresentation and FinalTasks.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            ' This runs only after the working file, the other files and the folder files have
            ' been closed, and after the application settings are back.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            state = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wAppEx.ErrorNumber = AU2x8118.enuExceptionNumber.AU2x8118_testcomplete_error

            Trace.TraceError("Error : " & wAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wAppEx
        Finally
            ' The Finally clears the reference on every exit, including early returns and
            ' exceptions, so no later call reuses the closed presentation.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' There is one consecutive code per phase. Each phase's generic Catch sets its own code,
    ''' so a logged number shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8118_preinit_error = 74531536 'A6A50010
        AU2x8118_init_error = 74531537 'A6A50011
        AU2x8118_initcomplete_error = 74531538 'A6A50012
        AU2x8118_pretest_error = 74531539  'A6A50013
        AU2x8118_test_error = 74531540 'A6A50014
        AU2x8118_testcomplete_error = 74531541 'A6A50015
    End Enum

End Class
