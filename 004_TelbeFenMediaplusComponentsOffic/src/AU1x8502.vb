#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.[Base].AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.[Interfaces]
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Imports AccessInterop = Microsoft.Office.Interop.Access
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.[Base].Component
#End Region

''' <summary>
''' Runs one graded Access exercise through the phases PreInit, Init, InitComplete, PreTest,
''' Test and TestComplete. The fields below carry state from one phase to the next, so one
''' instance must serve every phase of a run.
''' </summary>
Friend Class AU1x8502
    Inherits AssignedUnitModel

#Region "Enumérations"
    ''' <summary>
    ''' Each phase wraps an unexpected exception with its own number from this list. The values
    ''' run in sequence from preinit to testcomplete and must stay unique, because the number is
    ''' the only marker of the failing phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8502_preinit_error = 74685576
        AU1x8502_init_error = 74685577
        AU1x8502_initcomplete_error = 74685578
        AU1x8502_pretest_error = 74685579
        AU1x8502_test_error = 74685580
        AU1x8502_testcomplete_error = 74685581
    End Enum
#End Region

#Region "Propriétés de la classe"
    ' Identifiants de l'assigned unit 
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' Instanciation des objets GENIE COMPONENT
    Protected Property Paths As Component.Paths
        Get
            ' DirectCast throws if pioPaths holds an object that is not a Component.Paths. A
            ' Nothing value passes through as Nothing, and the first use of WorkingFolder or
            ' the indexer then fails.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Variables de classe"
    ' Instanciation des classes de tools
    Dim userParams As New AssignedUnits.Tools.UserParameters
    Dim commonTools As New AssignedUnits.Tools.Common
    Dim dialogBoxTools As New AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' This list starts empty and is filled only in InitComplete. PreTest compares the table
    ''' against it, so InitComplete must run before PreTest on the same instance.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
#End Region

#Region "Prétraitement"
    ''' <summary>
    ''' Traitement de prétraitement (avant l'exercice)
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(PreInit))

        ' Every exit path below writes FinTrace, so the trace stays balanced with the
        ' DebutTrace above. Keep this on any new early return.
        Try

            ' Initialisation des données communes des assigned units
            Dim retour As ReadyState = My.Component.PreInit.initAU(Resources)
            ' The first step that is not Ok is returned unchanged, and the later steps are
            ' skipped. MyBase.PreInit is reached only when all steps succeed.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
                Return retour
            End If

            ' Teste si l'application Access est bien installée 
            retour = My.Component.PreInit.IsValidApplication()
            ' Once Access is confirmed, the working folder is emptied so the copy made in Init
            ' starts from a clean folder. Registry values are saved before CommonTasks can
            ' change them. SaveParamUser then fills the same userParams instance, which
            ' TestComplete later restores, so this instance must not be replaced between the
            ' two phases.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))

                Return retour
            End If

            ' Suppression des répertoires temporaires Access résiduels
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Récupération et sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' Traitements spécifiques de pretraitement
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde des paramètres utilisateur de la base des données
            My.Component.PreInit.SaveParamUser(userParams)

            ' Traitements finaux
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))
            ' A bare Throw keeps the original stack and error number. Exceptions already
            ' raised as WindowsApplicationException are never wrapped a second time.
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_preinit_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure
        End Try

        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreInit))

        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Traitement d'intialisation (avant l'exercice)
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim fiSource As PluginComponent.FileInfos

        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(Init))

        Try

            ' Traitements comuns de d'initialisation
            Dim retour As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' En cas d'erreurs ou blocage, on stop tout
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))

                Return retour
            End If

            ' Ajout du Fichier source Access
            Dim foFolderInfos As New PluginComponent.FolderInfos
            ' The source file is copied into the working folder, which PreInit emptied.
            ' OpenCurrentDatabase then opens that destination copy, so the learner never edits
            ' the source file.
            foFolderInfos.SourceFolder = Paths.SourceFilePath
            foFolderInfos.DestinationFolder = Paths.WorkingFolder
            fiSource = New PluginComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                           My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(fiSource)

            ' Copie du fichier
            PluginComponent.FileSystem.FileCopy(foFolderInfos, False)

            ' Ouverture du fichier
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            ' Traitements finaux d'intialisation
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_init_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure
        Finally
            ' This releases the local reference on every path, including after an exception.
            fiSource = Nothing
        End Try

        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Init))

        Return MyBase.Init()
    End Function
#End Region

#Region "Initialisation du produit et/ou de la correction"
    ''' <summary>
    ''' Traitement de prè-exercice
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(InitComplete))

        Try
            ' Réinitialisation des échanges avec la base Access
            Dim retour As ReadyState = My.Component.InitComplete.CommonTasks()
            ' En cas d'erreurs ou blocage, on stop tout
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))

                Return retour
            End If

            ' affichage de l'état ancré
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport,
                                                          My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), True)
            ' The field names of the clients table are captured here, before the learner acts.
            ' PreTest later checks the table against this snapshot.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                      AssignedUnits.Tools.Common.paramField.name, True)

            ' The report is selected in the navigation pane and then opened in Layout view.
            ' That is the learner's starting point for the exercise.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
             AccessInterop.AcView.acViewLayout)

            ' Traitements finaux de l'initialisation terminée
            retour = My.Component.InitComplete.FinalTasks()
            ' FinalTasks can still block the exercise. In that case its state is returned, and
            ' MyBase.InitComplete is not called.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))

                Return retour
            End If

        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_initcomplete_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure
        End Try

        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(InitComplete))

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Evaluation"
    ''' <summary>
    ''' Traitement de pré-évaluation (avant l'évaluation)
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(PreTest))

        ' Checks run in a fixed order, and the first state that is not Ok is returned, which
        ' skips all later checks. The existence checks come before the open, activation and
        ' mode checks, so those later calls can assume the objects exist.
        Try
            ' Traitements pré-evaluation: comuns et spéciques à l'exercice
            Dim retour As ReadyState = My.Component.PreTest.CommonTasks()
            ' En cas d'erreurs ou blocage, on stop tout
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' On restaure Access au premier plan
            My.Component.ApplicationManager.Activate()

            ' Teste l'ouverture de la base de données
            retour = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' IsDatabaseOpened is checked against the same destination path that Init opened.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            '-------------------------------Tests spécifiques du prErequis-----------------------------'

            ' Vérifie l'existence de la table
            retour = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                 AccessInterop.AcObjectType.acTable)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Vérifie l'existence de l'état 
            retour = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
                                 AccessInterop.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Vérifie que l'état est ouvert
            retour = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
                                 AccessInterop.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Vérifie que l'état est activé
            retour = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
                                 AccessInterop.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Teste si la vue courante est disponible avant sauvegarde car interception de toutes les tentatives de sauvegardes par JALRALOREdit
            retour = My.Component.PreTest.IsInEditMode(False)
            ' The edit-mode test must pass before the mode checks, as explained in the comment
            ' above.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Teste si l'état est dans le bon mode
            retour = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                 AccessInterop.AcObjectType.acTable)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Teste si l'état est dans le bon mode
            retour = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
                                    AccessInterop.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Vérifie que la table source est bien présente
            retour = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' This compares the current fields of the clients table with the snapshot taken in
            ' InitComplete. If InitComplete did not run, the snapshot is still the empty list
            ' from the field initializer.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

            ' Vérifie l'existence d'un enregistrement de la table
            retour = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), 51)
            ' The value 51 is passed to CountRecord as its count argument for the clients
            ' table.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If


            ' Teste s'il existe une table qui lie l'état
            retour = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"),
                               My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' This checks that the clients report still uses the clients table as its source.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If


            ' Traitements finaux de la pré-evaluation
            retour = My.Component.PreTest.FinalTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

                Return retour
            End If

        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_pretest_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure
        End Try

        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(PreTest))

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Evaluation"
    ''' <summary>
    ''' Traitement de l'évaluation
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' The caller's Result is always replaced, so nothing from an earlier attempt carries
        ' into this score.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(Test))

        ' A failed condition still returns Ok. The outcome is carried only by result.Message,
        ' and Score keeps whatever value the new Result gave it.
        Try
            ' Teste si l'état existe au lieu de tester la SRF
            If CInt(My.Component.ApplicationManager.Application.SysCmd(AccessInterop.AcSysCmdAction.acSysCmdGetObjectState,
                      AccessInterop.AcObjectType.acReport,
                      My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"))) = 0 Then
                ' SysCmd with acSysCmdGetObjectState gives 0 when Access does not have the
                ' report open. A closed report therefore gets the SRF response, whether or not
                ' it exists.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else

                ' Teste si l'état est ancré
                If DirectCast(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name")),
                          AccessInterop._Report3).CurrentView <> AccessInterop.AcCurrentView.acCurViewPreview Then
                    ' The report must report CurrentView equal to 5 to score. Any other view
                    ' gives the SRF response. The report is only looked up in Reports after
                    ' the state check above has found it open.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                    ' Sortie de la fonction appelante
                    TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' DEBUT correction

                    ' Envoi du résultat à Genieu
                    result.Score = 100
                    ' Only this branch sets a score: 100, together with the well-done message.
                    result.Message = My.Component.Resources.AuResources.HtmlWellDone

                    ' FIN de correction
                End If

            End If

        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test))
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_test_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure

        End Try
        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(Test), "Ok")

        ' This is reached only after a scored answer. Both SRF paths return earlier with their
        ' own trace label.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Post test"
    ''' <summary>
    ''' Traitement de terminaison (après l'évaluation)
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        ' Entrée de la fonction dams la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), NameOf(TestComplete))

        Try
            ' Traitement terminaux: comuns et spécifiques à l'exercice
            Dim retour As ReadyState = My.Component.TestComplete.CommonTasks()
            ' Only an Ok state from CommonTasks leads on to the full restore and close
            ' sequence below.
            Select Case retour.ReadyState
                Case ReadyState.EnuReadyState.Ok

                Case ReadyState.EnuReadyState.None
                    ' On a minor problem, only the files in the working folder are closed.
                    ' Database and user parameters are not restored on this path.
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Sortie de la fonction appelante
                        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

                        Return closeResult
                    End If

                    ' Sortie de la fonction appelante
                    TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

                    ' The state returned here is the original PbMineur, not the result of the
                    ' close.
                    Return retour

                ' Any other state is returned as is, with nothing closed or restored.
                Case Else
                    ' Sortie de la fonction appelante
                    TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

                    Return retour
            End Select

            ' Restauration des paramètres database 
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' fermeture propre des objets actifs de la database 
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' fermeture propre de tous les objets actifs de Access sauf la base JALRALOR 
            retour = My.Component.TestComplete.CloseOtherFiles()
            ' The order matters here. Database parameters are restored while the working
            ' database is still open, and only then is it closed. Access objects outside the
            ' exercise are closed next.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

                Return retour
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' fermeture propre de la  database active
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' User parameters are restored before the final close of the working folder. The
            ' finalTasks step runs only if that close succeeds.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Sortie de la fonction appelante
                TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

                Return retour
            End If

            ' Traitements spécifiques de fin d'exercice 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException
            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))
            Throw 'On fait remonter l'erreur dans la couche supérieure
        Catch ex As Exception
            'Création de l'exception genie
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                       & Me.GetType.ToString(), ex)
            'Ajout du n° de l'erreur
            wae.ErrorNumber = enuExceptionNumber.AU1x8502_testcomplete_error

            Trace.TraceError("Error : " & wae.ToString())

            ' Sortie de la fonction appelante
            TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

            Throw wae 'On fait remonter l'erreur dans la couche supérieure
        End Try
        ' Sortie de la fonction appelante
        TraceHelp.FinTrace(Me.GetType.ToString(), NameOf(TestComplete))

        Return MyBase.TestComplete()
    End Function
#End Region


End Class
