Imports System.Resources
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports ERR = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports EnuRes = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Assessment step run by the host in phase order: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. The presentation and userParameters fields carry state from one phase to the
''' next, so each phase relies on the ones before it having run.
''' </summary>
Friend Class AU2x6303
    Inherits AssignedUnitModel

#Region "Variables"

#Region "Private Variables"
    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication and read by the restore calls in TestComplete.
    ''' If PreInit returns early before that call, this field stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Open in Init, then passed to GetPresentation in PreTest before the checks run. It
    ''' is cleared only in the Finally of TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  Guid de l'unité assignée
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Arborescences de dossier
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' With Shadows, code that holds this object as the base type reaches the base
            ' member, not this property.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "1 - Pré-initialisation de l'unité assignée"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Pré-Initialisation de l'unité assignée, contient le traitement previous au lancement du module
    '''         => aucune interaction avec l'utilisateur via des boites de messages ou autre ne devront etres réalisés ici
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ERR
        ' Every exit path below calls FinTrace with the same phase name, so each DebutTrace
        ' gets exactly one matching end. Any new return or throw needs the same pairing.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie que l'application est présente sur le poste et compatible Eniprint, puis initialisation de l'objet applicatif qui sera utilisé par tous les composants
            Dim loError As ERR = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-OK state is returned as it is, without throwing, and the later checks and
            ' the parameter save are skipped.
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loError
            End If

            'Vérification qu'aucun fenetre modal ne soit ouverte,.
            loError = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loError
            End If

            'Tests communs à toutes les unités assignées
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarde et modification de certains paramètres applicatifs (ex: Grille Office activée)
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Vérifications finales obligatoires
            loError = My.Component.PreInit.FinalTasks(Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loError
            End If

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_PreInit_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exBase
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every check above returned OK.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "2 - Initialisation de l'unité assignée"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Initialisation de l'unité assignée
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ERR
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim ofis As FolderInfos
        Dim oFi As FileInfos
        Try

            'Tâches récurrentes obligatoires pour le démarrage du test
            Dim loError As ERR = My.Component.Init.CommonTasks(Resources, Paths)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return loError
            End If

            'copie du fichier de travail vers le dossier de l'utilisateur
            ofis = New FolderInfos
            ofis.SourceFolder = Paths.SourceFilePath
            ofis.DestinationFolder = Paths(Resources)
            oFi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ofis.FileInfosList.Add(oFi)
            FileSystem.FileCopy(ofis, False)

            'Ouverture de la présentation sur laquelle l'utilisateur va travailler
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open arguments are ReadOnly = false, Untitled = false and
            ' WithWindow = true. The copy opens editable under its own file name, so the
            ' FileSave in InitComplete writes back to this working file, and it opens in a
            ' visible window the learner can use.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' taken to be the window that was just opened.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Modification de certains paramètres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Vérifications finales obligatoires
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_Init_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exBase
        Finally
            ' Runs on success and on every throw, so the copy descriptors are released either
            ' way.
            ofis = Nothing
            oFi = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "3 - Initialisation finale de l'unité assignée"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Initialisation finale de l'unité assignée
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ERR
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Tâches récurrentes obligatoires une fois que le document a été ouvert
            My.Component.InitComplete.CommonTasks(presentation)

            'Pose sur la diapositive active des tags qui vont pouvoir être repérés lors du test
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' The tags placed here are what TagOk in PreTest compares against. Tagging a
            ' different slide would make that check look in the wrong place.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Décochage de la grille avant enregistrement de la présentation
            My.Component.ApplicationManager.Application.ActivePresentation.SnapToGrid = MsoTriState.msoFalse

            'Sauvegarde du fichier de travail
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Renommage de la fenêtre pour préparer le test
            Dim loError As ERR = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A failing final task is returned rather than thrown, and the base InitComplete
            ' is skipped.
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return loError
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_InitComplete_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exBase
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


#End Region

#Region "4 - Pré - Test du travail à effectuer"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Pré - Test du travail à effectuer
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ERR
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Tâches récurrentes obligatoires
            Dim loError As ERR = My.Component.PreTest.CommonTasks(Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If
            ' The application is brought forward again before the presentation is fetched for
            ' checking.
            My.Component.ApplicationManager.Activate(False)
            'Récupération de la présentation
            loError = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If

            'Vérifie que la présentation est active
            loError = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If

            'Vérification que les différentes pastilles posées sur la diapositive active n'ont pas été déplacées
            loError = My.Component.PreTest.TagOk(Resources, presentation)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If

            'Vérification des diapositives de la présentation
            loError = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If

            'Vérifications finales obligatoires
            loError = My.Component.PreTest.FinalTasks(Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loError
            End If

        Catch woEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_PreTest_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exBase
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region


#Region "5 - Test du travail à effectuer"
    ''' <summary>
    ''' Test du travail à effectuer.
    ''' </summary>
    ''' <param name="result">le résutat du test</param>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ERR
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Any Result passed in by the caller is always replaced before the check runs.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' Only msoFalse counts as a failure. Any other SnapToGrid value, including
            ' msoTrue, scores 100. If presentation is Nothing, the member access throws, and
            ' the error is reported as AU2x6303_Test_Error.
            If presentation.SnapToGrid = MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed task is still a successful run: the score of 0 carries the outcome,
                ' and the returned state stays OK.
                Return New ERR(EnuRes.OK)
            Else
                'TEST OK
                result.Score = 100
                result.Message = Resources.HtmlWellDone()
            End If
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_Test_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exBase
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ERR(EnuRes.OK)
    End Function

#End Region


#Region "6 - Test Complete de l'UA"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Libération de la mémoire allouée à l'unité assignée
    ''' 1 - Fermer les fichiers ouverts durant le test (fichiers de travail, autres fichiers pour le test (ex copier coller)
    '''     Attention :
    '''         On doit Fermer seulement les fichiers/fênetres ouverts + renomer les fenetre ouvertes
    '''             si on ferme une fenetre vente le vendeur sera fermé => Impossible de renomer une fenetre fermé
    ''' 2 - Rétablir le grille de la présentation
    ''' 3 - Rétablir les paramètres utilisateur modifiés pour le test
    ''' 4 - Libérer les objets applicatifs
    ''' 5 - Libération de mémoire
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ERR
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches récurrentes obligatoires , appelées quelle que soit l'erreur rencontrée
            Dim loError As ERR = My.Component.TestComplete.CommonTasks(Resources)

            ' When the common tasks fail, files in the working folders are closed only for
            ' KO_Critical. Both branches skip RestoreParamPresentation and the normal close
            ' sequence below, and return the failing state.
            If Not loError.ReadyState = EnuRes.OK Then
                ' Only KO_Critical closes the files in the working folders here. Other non-OK
                ' states go straight to restoring the application settings.
                If loError.ReadyState = EnuRes.None Then
                    'Fermer les fichiers ouverts durant le test
                    Dim loCloseError As ERR = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not loCloseError.ReadyState = EnuRes.OK Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loCloseError
                    End If
                End If

                ' On this early path the application settings are put back before returning,
                ' even though the normal close sequence below is skipped.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loError
            End If

            'Rétablir le grille de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermeture des fichiers ouverts qui ne sont pas spécifiques au travail de l'utilisateur
            loError = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loError
            End If


            'Rétablir les paramètres utilisateur modifiés pour le test
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermeture des fichiers ouverts dans les dossiers Jalralor
            loError = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loError
            End If

            'Libération des objets applicatifs
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Libération de la mémoire et du collector mémoire
            loError = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not loError.ReadyState = EnuRes.OK Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loError
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exBase As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exBase.ErrorNumber = enuExceptionNumber.AU2x6303_TestComplete_Error
            Trace.TraceError("Error : " & exBase.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exBase

        Finally
            ' This runs on every exit, including the early returns, so a later phase never
            ' sees the presentation from this run.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' One number per phase. Each is set on exceptions wrapped in the phase of the same name,
    ''' so a logged number identifies both this step and its phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6303_PreInit_Error = 22492665
        AU2x6303_Init_Error = 22492666
        AU2x6303_InitComplete_Error = 22492667
        AU2x6303_PreTest_Error = 22492668
        AU2x6303_Test_Error = 22492669
        AU2x6303_TestComplete_Error = 22492670
    End Enum

End Class
