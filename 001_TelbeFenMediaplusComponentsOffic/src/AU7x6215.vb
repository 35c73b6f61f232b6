Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports System.IO

''' <summary>
''' One exercise step driven by the plug-in through its phases in order: PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete. Fields set in one phase are read in a later one,
''' so the same instance must be used for every phase.
''' </summary>
Friend Class AU7x6215
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumération des types d'erreur : 42506680 -> 42506685
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own error number in the range 42506680 to 42506685, so a logged
        ''' number shows which phase failed. New numbers must stay inside this block.
        ''' </summary>
        AU7x6215_PreInit_Error = 42506680
        AU7x6215_Init_Error = 42506681
        AU7x6215_InitComplete_Error = 42506682
        AU7x6215_PreTest_Error = 42506683
        AU7x6215_Test_Error = 42506684
        AU7x6215_TestComplete_Error = 42506685
    End Enum

    ' déclaration de la class JalralorFolderManager permettant de gérer les dossiers
    ' MAPI de la composante
    Private userParams As UserParameters = New UserParameters
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private commonTools As Tools.Common = New Tools.Common

    ''' <summary>
    ''' jalralorFolder is set in Init and read again in InitComplete, where the tagged mail is taken
    ''' from it.
    ''' </summary>
    Private jalralorFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' initFolder and initFolderId describe the inbox folder that the learner works in.
    ''' TestComplete finds the folder again through initFolderId, not through its name.
    ''' </summary>
    Private initFolder As MAPIFolder = Nothing
    Private initFolderId As String

    ''' <summary>
    ''' Obtient l'identifiant de l'AU.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Obtient l'interface des chemins utilisés par la composante 
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base class stores the value, so both the base and this typed property always
            ' return the same object.
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = (value)
        End Set
    End Property

    ''' <summary>
    ''' Pré-Initialise l'Unité Affectée : Cette méthode est automatiquement appelée par le PlugIn.
    ''' Les opérations exécutées dans cette fonction sont soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        ' -----------------------------------------
        ' Trace d'Exécution de la procedure PreInit
        ' -----------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' A WindowsApplicationException is rethrown as it is, so it keeps its own error number.
        ' Any other exception is wrapped with this phase's number. Every phase follows this same
        ' pattern.
        Try

            '///////////////////
            ' 1- initialisation
            '///////////////////
            Dim state As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A step that is not ready stops the phase at once, and that state is returned to the
            ' caller unchanged.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            '///////////////////////////////////////////////////////////
            ' 2- on doit tester si un dialogue modal est visible à l'écran
            ' le cas échéant, un erreur est déclanchée
            '///////////////////////////////////////////////////////////
            state = My.Component.PreInit.IsValidApplication()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            ' Checks that no modal dialog is open before the mailbox is changed, because such a
            ' dialog would block the Outlook calls that follow.
            state = My.Component.PreInit.IsDialogBoxClosed()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            '/////////////////////////////////
            ' 3- Sauvegarde des valeurs de base
            '/////////////////////////////////
            My.Component.PreInit.SaveRegistryValues(userParams)

            '///////////////////////////////
            ' 4- Réalise les taches communes
            '///////////////////////////////
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' Registry values are saved before any later step can change them. TestComplete
            ' restores them from the same userParams object.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            '/////////////////////////////////
            ' 5- On doit verifier que la bonne maquette est utilisée
            '/////////////////////////////////
            state = My.Component.PreInit.isCorrectAccount()
            ' The user profile is changed only after the account check passes, so an unexpected
            ' mailbox is never modified.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            '//////////////////////////////////
            ' 6- modification du profile utilisateur
            '//////////////////////////////////
            My.Component.PreInit.SaveParamUser(userParams)

            '//////////////////////////////////
            ' 7- L'Unité Affectée nécéssite l'affichage : 
            ' l'affichage de l'explorer est nécéssaire
            '/////////////////////////////////
            commonTools.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            '/////////////////////////////////
            ' 8 - Réalise les taches finales.
            '/////////////////////////////////
            state = My.Component.PreInit.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' -----------------------------------------
                ' Trace d'Exécution de la procedure PreInit
                ' -----------------------------------------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                '/////////////////////////////////
                ' Retourne le code erreur.
                '/////////////////////////////////
                Return state
            End If
        Catch ex As WindowsApplicationException

            ' Trace la fin de la tache en cours.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As System.Exception

            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            ' Trace la fin de la tache en cours.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Envoi l'erreur.
            Throw exp

        End Try

        ' --------------------------------------
        ' Trace de Fin de la Méthode PreInit
        ' --------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only after all local steps have returned ReadyOK.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Construit l’environnement logique de travail si celui-ci n’est pas défini sur DVD : 
    ''' Ouverture de fichier, initialisation de la base de registre,...). 
    ''' Les opérations exécutées dans cette fonction ne sont pas soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' le seul but de Init est de préparer suffisamment l'environnement pour que le stagiaire
    ''' puisse tester efficacement les savoir-faire explicités dans la section du livre
    ''' </remarks>
    Public Overrides Function Init() As ReadyState

        Dim eniworkingFiles As FileInfos
        Dim jalralorWorkingFolders As FolderInfos
        Dim jalralorExportFolders As FolderInfos

        ' ------------------------------------
        ' Trace de Début de la Méthode Init
        ' ------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            '////////////////////////////////////
            ' 1 - Réalise toutes les tâches communes
            '////////////////////////////////////
            Dim state As ReadyState = My.Component.Init.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' -----------------------------------------
                ' Trace d'Exécution de la procedure Init
                ' -----------------------------------------
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

                ' Retour du message d'erreur. 
                Return state
            End If

            '////////////////////////////////////
            ' 2 - Copier les fichiers dans le dossier source
            '////////////////////////////////////
            ' informations concernant le chemin de destination source => destination
            jalralorWorkingFolders = New FolderInfos
            ' The source file is copied from Paths.SourceFilePath into Paths.Workingfolder. The
            ' file names come from the resource keys File_SourceName_1 and File_DestinationName_1.
            jalralorWorkingFolders.SourceFolder = Paths.SourceFilePath
            jalralorWorkingFolders.DestinationFolder = Paths.Workingfolder

            ' informations concernant les fichiers à manipuler
            eniworkingFiles = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            jalralorWorkingFolders.FileInfosList.Add(eniworkingFiles)

            ' copy des fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(jalralorWorkingFolders, False)

            '////////////////////////////////////
            ' 3 - Création d'un folder JALRALOR
            '////////////////////////////////////
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            '////////////////////////////////////
            ' 4 - Suppression du folder JALRALOR de la maquette s'il est déjà présent
            '////////////////////////////////////
            For Each folderItem As MAPIFolder In ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders
                ' Names are compared case-insensitively, so an existing folder is removed whatever
                ' its capitalisation.
                If (folderItem.Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("var_folder_name").ToLower()) Then
                    jalralorManager.deleteCompleteFolder(folderItem)
                End If
            Next

            '////////////////////////////////////
            ' 5 - Récupération du folder JALRALOR_01 de la maquette
            '////////////////////////////////////
            Dim maquetteFolder As MAPIFolder = commonTools.getFolderByName(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), _
                                                                                My.Component.Resources.AuResources.GetStringValue("var_folder_name"))

            '////////////////////////////////////
            ' 5 - Soit il n'est pas la ... on le déplace
            '     Soit il y est ... on efface les messages s'il y en a 
            '////////////////////////////////////
            If maquetteFolder Is Nothing Then
                ' la maquette ne contient pas de dossier "JALRALOR_01"
                initFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders.Add _
                                          (My.Component.Resources.AuResources.GetStringValue("var_folder_name"), System.Reflection.Missing.Value)
                ' The EntryID is kept because TestComplete looks the folder up by this ID, which
                ' still works if the learner renames the folder.
                initFolderId = initFolder.EntryID

            Else
                ' la maquette contient un dossier "JALRALOR_01"
                jalralorManager.deleteCompleteItems(maquetteFolder)
                ' When the folder already exists, it is emptied and kept, and its ID is stored in
                ' place of a new folder's ID.
                initFolder = maquetteFolder
                initFolderId = maquetteFolder.EntryID

            End If

            '////////////////////////////////////
            ' 6 - Copier les mails et taches dans le dossier JALRALOR de stk
            '////////////////////////////////////
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            '////////////////////////////////////
            ' 7 - Affichage du dossier "jalralorFolder" dans l'outlook explorer
            '////////////////////////////////////
            commonTools.displayFolder(jalralorFolder)

            '//////////////////////////////////
            ' 8 - réalise les taches finales
            '//////////////////////////////////
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            ' Trace la fin de la tache en cours.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As System.Exception
            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            ' Trace la fin de la tache en cours.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            ' Envois l'erreur.
            Throw exp
        Finally
            ' libération des variables
            jalralorWorkingFolders = Nothing
            eniworkingFiles = Nothing
            jalralorExportFolders = Nothing
        End Try

        ' -------------------------------------
        ' Trace de Fin de la Méthode Init
        ' -------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The local variables are cleared in Finally on every exit path, including when an
        ' exception is thrown.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Traite la phase de post-initialisation. Les opérations exécutées dans cette fonction 
    ''' ne sont pas soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState

        Dim itemMail As MailItem = Nothing

        ' --------------------------------------
        ' Trace de Debut de la Méthode Init
        ' --------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' ///////////////////////////////////
            ' 1 Réalise les taches finales
            ' ///////////////////////////////////
            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()

            ' Here a state other than ReadyOK returns before the view, the working-folder cleanup
            ' and the mail move take place.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' -------------------------------------------
                ' Trace de fin de la phase de finalisation
                ' -------------------------------------------
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                ' Retourne un message d'erreur.
                Return state
            End If

            '////////////////////////////////////
            ' 2 - Application de la vue JALRALOR au dossier courant
            '////////////////////////////////////
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer.CurrentFolder, _
                                   JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            '//////////////////////////////////////////////////////////
            ' 3 suppression de tous les fichiers du dossier maison :
            ' le fichier "JALRALOR_01.pst" doit être détaché dans la phase de test
            ' pour ne pas etre verrouillé et donc supprimable
            '/////////////////////////////////////////////////////////
            commonTools.emptyTheFolder(Paths.Workingfolder)

            ' récupération du seul mail à utiliser
            itemMail = jalralorManager.getObjectTaggedFromFolder("mail-5", jalralorFolder)

            ' déplacement de l'item vers le dossier maquette
            itemMail.Move(initFolder)

            ' ///////////////////////////////////
            ' 5 Réalise les taches finales
            ' ///////////////////////////////////
            state = My.Component.InitComplete.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' ------------------------------------------
                ' Trace de fin de la phase de finalisation.
                ' ------------------------------------------
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                ' Retourne un message d'erreur.
                Return state
            End If

        Catch ex As WindowsApplicationException

            ' -------------------------------------------
            ' Trace de fin de la phase de finalisation.
            ' -------------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As System.Exception

            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            ' Trace la fin de la tache en cours.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            ' Envois l'erreur.
            Throw exp

        Finally
            ' libération de la mémoire
            itemMail = Nothing

        End Try

        ' --------------------------------------
        ' Trace de Fin de la Méthode Init
        ' --------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' The base InitComplete runs only when the final tasks returned ReadyOK.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Effectue un contrôle de l'environnement : l'état de l'environnement doit convenir pour la réalisation du test. 
    ''' Les opérations exécutées dans cette fonction sont soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState

        Dim maquetteFolder As MAPIFolder = Nothing
        ' ---------------------------------------
        ' Trace de Debut de la Méthode PreTest
        ' ---------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' ///////////////////////////////////////
            ' 1 - Réalise toutes les taches communes
            ' ///////////////////////////////////////
            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            ' //////////////////////////////////////////
            ' 2 - Vérifier présence de l'application
            ' //////////////////////////////////////////
            state = My.Component.PreTest.hasExplorer()
            ' The test needs an open Outlook explorer. Without one, the phase stops here and
            ' returns the state.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            ' /////////////////////////////////////////
            ' 3 - Activer l'application
            ' /////////////////////////////////////////
            ApplicationManager.Activate(False)

            ' ///////////////////////////////////////////
            ' 5 Réalise les taches finales
            ' ///////////////////////////////////////////
            state = My.Component.PreTest.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' -------------------------------------------
                ' Trace de fin de la phase de pretest
                ' -------------------------------------------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Retourne un message d'erreur.
                Return state
            End If

        Catch ex As WindowsApplicationException

            ' -------------------------------------------
            ' Trace de fin de la phase de finalisation
            ' -------------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As System.Exception

            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)

            ' -------------------------------------------
            ' Trace de fin de la phase de pretest 
            ' -------------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            ' Envois l'erreur.
            Throw exp

        End Try

        ' -------------------------------------------
        ' Trace de fin de la phase de finalisation
        ' -------------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' The base PreTest runs only after the application was activated and the final tasks
        ' succeeded.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Si la procédure du test se fait de façon autonome, alors cette fonction vérifie que le test a bien été réalisé 
    ''' selon les prévisions, dans le cas contraire elle retourne un code d'erreur. 
    ''' Les opérations exécutées dans cette fonction ne sont pas soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' ------------------------------------------
        ' Trace de Debut de la Méthode Test
        ' ------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' //////////////////////////////////////
        ' préparation du retour du test
        ' //////////////////////////////////////
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' result is created before the Try block, so the caller holds a Result object even when
        ' the test throws.
        Try

            ' //////////////////////////////////////
            ' 1 Détermination du chemin du fichier à tester
            ' //////////////////////////////////////
            Dim exportFileInfo As FileInfo = New FileInfo(Path.Combine(Paths.Workingfolder, My.Component.Resources.AuResources.GetStringValue("var_filexport_name")))

            ' //////////////////////////////////////
            ' 2 Test l’existence ou non des fichiers. Premier test qui doit avoir une réponse positive.
            ' //////////////////////////////////////
            If (Not exportFileInfo.Exists()) Then
                ' A missing export file is a failed exercise, not an error. The score is 0 and the
                ' state is still ReadyOK, so the learner gets the feedback in Html_Response_A.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' //////////////////////////////////////
            ' 3 Control de la taille des fichiers. Second test qui doit avoir une réponse positive.
            ' //////////////////////////////////////
            If (exportFileInfo.Length() <> CLng(My.Component.Resources.AuResources.GetStringValue("var_filesize"))) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks only when the file exists and has the expected size. No partial score is
            ' given.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            ' ------------------------------------------
            ' Trace de Fin de la Méthode Test
            ' ------------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As System.Exception

            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_Test_Error
            Trace.TraceError("Error : " & exp.ToString)

            ' ------------------------------------------
            ' Trace de Fin de la Méthode Test
            ' ------------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            ' Envois l'erreur.
            Throw exp


        End Try

        ' ------------------------------------------
        ' Trace de Fin de la Méthode Test
        ' ------------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Effectue un contrôle de l'environnement. 
    ''' Les opérations exécutées dans cette fonction sont soumises à autorisation.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState

        Dim maquetteFolder As MAPIFolder = Nothing

        ' --------------------------------------
        ' Trace de debut de la Méthode TestComplete
        ' --------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' ///////////////////////////////
            ' 1 Réalise les taches communes
            ' ///////////////////////////////
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()
            ' A failed common task returns early. Registry values are still restored, except for
            ' the ReadOK1 state.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                If (state.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return state
            End If

            ' /////////////////////////////////////
            ' 2 - verification enregistrement du répertoire de travail
            ' /////////////////////////////////////
            maquetteFolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(initFolderId)

            ' GetFolderFromID gives the folder recorded in Init even if the learner renamed or
            ' moved it.
            If (Not (maquetteFolder Is Nothing)) Then
                ' A failed rename or the pause is ignored, so the folder is deleted in every case
                ' once it is found.
                Try
                    maquetteFolder.Name = "JALRALOR1"
                    System.Threading.Thread.Sleep(500)
                Catch ex As System.Exception
                    ' ignorer l'erreur
                End Try
                ' The exercise folder is always removed here, whether the learner passed or
                ' failed.
                jalralorManager.deleteCompleteFolder(maquetteFolder)
            End If

            ' /////////////////////////////////////
            ' 3 - Restore user's parameters
            ' /////////////////////////////////////
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' /////////////////////////////////////
            ' 4 - suppression de la view JALRALOR
            ' /////////////////////////////////////
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            ' /////////////////////////////////////
            ' 5 - Restore registry values
            ' /////////////////////////////////////
            My.Component.TestComplete.RestoreRegistryValues(userParams)


            ' //////////////////////////////////////////
            ' 6 Réalise les taches finales
            ' //////////////////////////////////////////
            My.Component.TestComplete.FinalTasks(Paths)

            ' /////////////////////////////////////////////
            ' On referme le fichier PST uniquement s'il a ete créé
            '/////////////////////////////////////////////
            Dim bCloseApplication As Boolean = False
            ' Stores without a file path are skipped. Any store whose path contains the working
            ' folder or the export file name, compared case-insensitively, is detached.
            For Each jalralorStore As Store In ApplicationManager.Application.Session.Stores
                If (Not jalralorStore.FilePath Is Nothing) Then
                    ' Or evaluates both Contains calls, so the second FilePath.ToLower() call also
                    ' runs when the first one has already matched.
                    If (jalralorStore.FilePath.ToLower().Contains(Paths.Workingfolder.ToLower()) Or _
                        jalralorStore.FilePath.ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_filexport_name").ToLower())) Then
                        bCloseApplication = True
                        ApplicationManager.Application.Session.RemoveStore(jalralorStore.GetRootFolder())
                    End If
                End If
            Next
            ' Outlook is closed only if at least one such store was detached. Detaching and
            ' closing release the file lock, so the working folder can be emptied below.
            If (bCloseApplication) Then
                ApplicationManager.CloseApplication()
            End If


            ' ////////////////////////////////////////
            ' vidage du dossier de travail
            ' ////////////////////////////////////////
            commonTools.emptyTheFolder(Paths.Workingfolder)


        Catch ex As WindowsApplicationException

            ' ---------------------------------------
            ' Trace de Fin de la Méthode TestComplete
            ' ---------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception

            ' Création de l'exception à lever.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                          & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6215_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)

            ' ---------------------------------------
            ' Trace de Fin de la Méthode TestComplete
            ' ---------------------------------------
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            ' Envois l'erreur.
            Throw exp

        End Try

        ' ---------------------------------------
        ' Trace de Fin de la Méthode TestComplete
        ' ---------------------------------------
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete runs only after the user's settings, the view and the registry
        ' were restored and the working folder was emptied.
        Return MyBase.TestComplete()

    End Function

End Class
