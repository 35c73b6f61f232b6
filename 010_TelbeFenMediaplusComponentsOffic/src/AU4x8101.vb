Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Classe de traitement de l'unité AU4x8101
''' </summary>
''' <remarks></remarks>
Friend Class AU4x8101
    Inherits AssignedUnitModel

#Region "Declarations"

#Region "Enumérations"

    ''' <summary>
    ''' Identificateur des erreurs métier de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The business exceptions thrown by this unit pass through unchanged and keep their
        ''' own number. Any other exception is wrapped, and the wrapper gets the number for the
        ''' phase in which it occurred.
        ''' </summary>
        AU4x8101_PreInit_Error = 64509620
        AU4x8101_Init_Error = 64509621
        AU4x8101_InitComplete_Error = 64509622
        AU4x8101_PreTest_Error = 64509623
        AU4x8101_Test_Error = 64509624
        AU4x8101_TestComplete_Error = 64509625
    End Enum

#End Region

#Region "Constantes, variables...."

    'Variable utilisé récupérer ou stocker les informations utilisateur.
    Private userParameters As Tools.UserParameters
    Private fileDate As DateTime
    'Variable permettant de stocker les workbooks Excel.
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Identifiant de la classe"

    ''' <summary>
    ''' Retourne l'identifiant unique de la classe
    ''' </summary>
    ''' <value>Identifiant GUID unique de la unité d'exécution</value>
    ''' <returns>Identifiant GUID unique de la unité d'exécution</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            'Revoie d'un objet GUID

        End Get
    End Property

#End Region

#Region "Paths"

    'Déclaration du chemin de travail
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' The base pioPaths field is reused with a narrower type. CType throws
            ' InvalidCastException if it holds anything other than Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' The value is written to the base field, so the base class sees the same Paths
            ' object.
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Méthodes d'éxécution"

#Region "PreInit"

    ''' <summary>
    ''' Préinitialisation des paramètres
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Déclaration de variables objets.
        Dim res As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration du bloc Try Catch Finally
        Try

            'Valide si l'application est compatible avec au moins la version 97.
            res = My.Component.PreInit.IsValidApplication(Resources)

            'Verifie si la validation de l'application s'est déroulée correctement.
            If res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                'Retour objet Res
                Return res
            End If

            'Valide si l'application est démarrée
            res = My.Component.PreInit.IsApplicationStarted(Resources)

            'Vérifie si la validation de l'application c'est terminée.
            If res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                'Retour objet Res
                Return res
            End If

            'Supression du fichier de registre
            CleanRegistry(Resources.GetStringValue("var_registrypath"))

            'Instance de la class Excel
            AppManager101 = New My.Component.PreInit.AU101

            '------------------------------------------------
            ' Bloc de commandes

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, AppManager101)

            'Fin bloc de commandes
            '------------------------------------------------

            'Sauvegarde de l'environnement
            UserParameters = My.Component.PreInit.SaveUserParameters

            'Traitement des erreurs métiers
        Catch PreInit_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Envoi de l'erreur métier à la sortie
            Throw

            'Traitement des erreurs systèmes
        Catch PreInit_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, PreInit_Error_System)

            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_PreInit_Error

            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage

            'Bloc de fin
        Finally

        End Try

        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Retourne au gestionnaire du serveur l'état d'initialisation de l'unité réalisée.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Initialisation de la classe du contrôleur
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Déclaration de variables objets.
        Dim myFileInfo As FileInfos

        'Déclaration du bloc Try Catch Finally
        Try

            ' Only one source/destination pair is copied. Its destination name is the same
            ' resource, File_DestinationName_1, that Test and the registry cleanup search for,
            ' so the three must stay in step.
            Dim myFolderInfo As New FolderInfos

            'mise à jour du chemin source
            myFolderInfo.SourceFolder = Paths.SourceFilePath
            'mise à jour du chemin destination
            myFolderInfo.DestinationFolder = Paths(Resources)

            'Ajout du nom du fichier source et destination aux collections de chemins
            myFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' FileCopy must run before FinalTasks, because FinalTasks works on the destination
            ' folder that the copy fills.
            myFolderInfo.FileInfosList.Add(myFileInfo)

            'Copie des documents.
            FileSystem.FileCopy(myFolderInfo)

            'Affecte les date du fichier
            My.Component.Init.FinalTasks(Paths(Resources))

            'Traitement des erreurs métiers
        Catch Init_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Envoi de l'erreur métier à la sortie
            Throw

            'Traitement des erreurs systèmes
        Catch Init_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Init_Error_System)

            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_Init_Error

            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage

            'Bloc de fin
        Finally
            ' This runs on success and on both exception paths.
            myFileInfo = Nothing
        End Try

        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Traitement
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Initialisation de la classe du contrôleur
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        'Déclaration du bloc Try Catch Finally
        Try

            'Traitement des erreurs métiers
        Catch InitComplete_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Envoi de l'erreur métier à la sortie
            Throw

            'Traitement des erreurs systèmes
        Catch InitComplete_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, InitComplete_Error_System)

            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_InitComplete_Error

            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage

            'Bloc de fin
        Finally

        End Try

        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Traitement
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Pré Test des éléments a vérifier
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Déclaration de variables objets.
        Dim res As Client.Plugin.Base.AssignedUnit.ReadyState


        'Déclaration du bloc Try Catch Finally
        Try

            '------------------------------------------------
            ' Bloc de commandes

            'Lancement des tâches communes du PreTest
            res = My.Component.PreTest.CommonTasks(Resources)

            'Bloc de vérification du statut de l'unité
            'Si le traitement c'est mal passé : sortie de procédure de Pré-test
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                'Retour objet res
                Return res
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Validation si l'application est active
            res = My.Component.PreTest.IsInEditMode(Resources)

            'Valide l'état de sortie
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                'Retour objet res
                Return res
            End If

            'Validation si le document est visible
            res = My.Component.PreTest.IsWorkBookHide(Resources, "")

            'Valide l'état de sortie
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                'Retour objet res
                Return res
            End If

            'Fin bloc de commandes
            '------------------------------------------------

            'Traitement des erreurs métiers
        Catch PreTest_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Envoi de l'erreur métier à la sortie
            Throw

            'Traitement des erreurs systèmes
        Catch PreTest_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, PreTest_Error_System)

            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_PreTest_Error

            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage

        End Try

        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Renvoi de l'objet res
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Vérification des éléments à mettre à jour ou contrôler.
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Both variables are set before the Try so that the Finally block and every return
        ' path see a defined value.
        Dim myWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim booCheck As Boolean = False
        ' result is created before any check, so the caller receives a Result object even when
        ' an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        'Déclaration d'un Trace

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Déclaration du bloc Try Catch Finally
        Try

            'Recherche de la bonne ouverture
            For worksheetCount As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                ' The Workbooks collection is 1-based. Matching is on file name only, ignoring
                ' case, and the first match is taken. A same-named workbook from another
                ' folder is found here and then rejected by the folder check.
                If My.Component.ApplicationManager.Application.Workbooks(worksheetCount).Name.ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    'Recherche de la bonne ouverture
                    myWorkBook = My.Component.ApplicationManager.Application.Workbooks(worksheetCount)
                    Exit For
                End If
            Next
            ''------------------------------------------------
            'Bloc de vérification du statut de l'unité
            If myWorkBook Is Nothing Then
                ' A scoring failure still returns Succeed, because the phase itself ran. The
                ' outcome travels in result.Score and result.Message. The checks run in a
                ' fixed order: not open, wrong folder, not active, note missing. Only the
                ' first failure is reported, so reordering them changes the message a trainee
                ' sees.
                result.Score = 0
                ' Reached when no open workbook carries the destination file name.
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification du dossier d'enregistrement du classeur
            If Paths.encodePath(Paths.formatLocalSkyDrivePath(myWorkBook.Path, Resources, "")).ToLower <> Paths(Resources).ToLower Then
                ' The workbook folder is passed through formatLocalSkyDrivePath and encodePath
                ' and then compared, ignoring case, with the working folder used in Init. Any
                ' other folder scores 0.
                result.Score = 0
                ' The workbook is open, but it is saved in a folder other than the working
                ' folder.
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Only the name of the active workbook is compared. Excel cannot hold two open
            ' workbooks with the same name at once, so a name match identifies the expected
            ' workbook.
            If My.Component.ApplicationManager.Application.ActiveWorkbook.Name.ToLower <> Resources.GetStringValue("File_DestinationName_1").ToLower Then
                ' The expected workbook is open in the right folder but is not the active one.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '------------------------------------------------
            'Parcours de toutes les feuilles pour le contrôle des commentaires.
            '------------------------------------------------
            For Each myWorksheet As Microsoft.Office.Interop.Excel.Worksheet In myWorkBook.Worksheets
                'Vérification de la présence du commentaire dans la cellule Z100
                If myWorksheet.Range("Z100").Comment IsNot Nothing AndAlso _
                    myWorksheet.Range("Z100").Comment.Text.ToLower = Resources.GetBaseStringValue("Comment_General").ToLower Then

                    ' The note is looked for only in Z100, on any sheet. The Nothing check
                    ' comes first because a cell without a note returns Nothing, and reading
                    ' Text would then throw. Such a throw would surface as the Test system
                    ' error instead of a 0 score. The comparison is exact apart from case and
                    ' uses GetBaseStringValue, not GetStringValue.
                    booCheck = True

                    'Arret du parcours dès que le commentaire est trouvé
                    Exit For

                End If
            Next
            ' booCheck is set only inside the sheet loop, so it stays False when no sheet
            ' carries the expected note.
            If booCheck = False Then
                'Le contrôle n'a pas été réalisé
                result.Score = 0
                ' Every earlier check passed, but no sheet has the expected note in Z100.
                result.Message = Resources.GetStringValue("Html_Response_D")

                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                'Envoi du fichier et du score à la sortie.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                'Affichage de la réussite de l'unité d'exécution.
                result.Score = 100
                ' GoTo leaves the Try, so the Finally block runs before WellDone, and the end
                ' trace for Test is written once there and once with "Ok".
                result.Message = Resources.HtmlWellDone
                'Tous les tests sont resssus
                GoTo WellDone
            End If

            'Fin bloc de commandes
            '------------------------------------------------

            'Traitement des erreurs métiers
        Catch Test_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Envoi de l'erreur métier à la sortie
            Throw

            'Traitement des erreurs systèmes
        Catch Test_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Test_Error_System)

            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_Test_Error

            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage

        Finally
            'Libération de l'objet 
            myWorkBook = Nothing
            ' This runs on every exit from the Try, including the early returns and the GoTo.
            ' Those paths already write their own end trace, so the trace is written a second
            ' time here.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        End Try

        'Tous les tests sont resssus 
WellDone:
        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        'Renvoi de l'objet res 
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Termine les manipulations sur le test
    ''' </summary>
    ''' <returns>Retourne la valeur indiquant l'état de préparation de l'unite d'éxécution</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        'Déclaration du bloc Try Catch Finally
        Try

            '------------------------------------------------
            ' Bloc de commandes

            'Test d'éxécution commun
            Dim res As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'Verifie si le traitement est correct
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Verifie si une erreur est retournée
                If (res.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'Essaie de fermer les fichiers ouverts par l'utilisateur
                    Dim myResCloseAllFiles As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' Closing the files is attempted only when the common tasks report Fail.
                    ' If that close also fails, its own state is returned instead of the
                    ' original one. Other non-Succeed states return at once without closing
                    ' anything.
                    If myResCloseAllFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fermeture si erreur
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myResCloseAllFiles
                    End If
                End If
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Once the close succeeds, the original state from the common tasks is
                ' returned.
                Return res
            End If

            'Validation si l'application est active
            res = My.Component.PreTest.IsInEditMode(Resources)

            'Valide l'état de sortie
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'Retour objet res
                Return res
            End If

            ''------------------------------------------------
            ' Bloc de commandes
            'Fermeture des nouveaux fichiers
            My.Component.TestComplete.CloseNewFiles101()

            'Fermeture des fichiers ouvers (Destination)
            My.Component.TestComplete.CloseWorkingFile101(Resources, 1)

            'ajout du 09_07_12 fermeture des fichiers ouvers différents de celui attendu (validation de tous les worbooks pour n'en laisser aucun)
            'Elle ne peut terminer le traitement que si il n'y a plus de workbook ouvert : Fermeture de l'application
            res = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' All other workbooks must be closed before the settings are restored. If any
            ' remain, the method returns here, so the user parameters are not restored and the
            ' process is not closed on this path.
            If (res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Renvoi de l'objet res
                Return res
            End If

            ''------------------------------------------------
            ''Restauration de l'environnement
            '-----------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Essaie de fermer les fichiers ouverts par l'utilisateur
            Dim myResCloseAllFilesList As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The process is closed by its Id only after every close step above has succeeded.
            ' A failure here returns first and leaves the process running.
            If myResCloseAllFilesList.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture si erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'La fermeture est mauvaise
                Return myResCloseAllFilesList
            End If

            'Fermeture du processus
            My.Component.ApplicationManager.CloseXlProcessByShell(My.Component.ApplicationManager.GetProcess.Id)

            'Fin bloc de commandes
            '------------------------------------------------

        Catch TestComplete_Error As WindowsApplicationException
            'Fermeture si erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Envoi de l'erreur métier à la sortie
            Throw

        Catch TestComplete_Error_System As Exception
            'Déclaration d'une nouvelle erreur métier pour renvoyer l'erreur système à la sortie
            Dim myErrorMessage As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, TestComplete_Error_System)
            'Déclaration du numéro de l'erreur métier qui va être surchargé
            myErrorMessage.ErrorNumber = enuExceptionNumber.AU4x8101_TestComplete_Error
            'Ecrire l'erreur système dans le fichier trace.log
            Trace.TraceError(String.Concat("Error : ", myErrorMessage.ToString))
            'Ecriture de la trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Renvoi d'une erreur métier incluant l'erreur système
            Throw myErrorMessage
        Finally
            'Libération de l'objet du contrôleur chargeur de l'Add-in.
            AppManager101 = Nothing
        End Try

        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'renvoi de l'objet res
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Fonctions interne/Externe"

    'Objet appelé par le gestionnaire d'instance de l'application hote.
    Private AppManager101 As My.Component.PreInit.AU101

    ''' <summary>
    ''' Nettoie les listes MRU de la base de registre
    ''' </summary>
    ''' <param name="pathRegistry">chemin d'acces à la cle Registry</param>
    ''' <remarks></remarks>
    Sub cleanRegistry(ByVal pathRegistry As String)
        ' The "User MRU" branch is searched one level down through its subkeys (False). The
        ' base path is searched directly (True). Both must run so that entries under either
        ' layout are removed.
        cleanRegistryMRU(pathRegistry & "\User MRU", False)
        cleanRegistryMRU(pathRegistry, True)
    End Sub

    ''' <summary>
    ''' Supprime les anciennes valeurs enregistrées dans la base registre
    ''' </summary>
    ''' <param name="pathRegistry">chemin d'acces à la cle Registry</param>
    ''' <remarks></remarks>
    Sub cleanRegistryMRU(ByVal pathRegistry As String, ByVal isLocalAccount As Boolean)
        ' Renumbering runs only for a list where at least one value was deleted, so untouched
        ' lists keep their names.
        Dim isCleanFiles As Boolean = False
        Dim isCleanPlaces As Boolean = False

        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "cleanRegistryMRU")

        'ouverture du chemin d'accès
        Dim regBaseKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pathRegistry)
        ' A missing key is not an error: nothing is cleaned and no list is renumbered.
        If Not regBaseKey Is Nothing Then

            'branchement de la registry key
            Dim regFileMRUKey = getMRUKey(regBaseKey, "File MRU", isLocalAccount)
            If Not regFileMRUKey Is Nothing Then
                'parcours des valeurs 
                For Each _file As String In regFileMRUKey.GetValueNames
                    'recherche des occurences du fichier et du dossier de travail
                    If regFileMRUKey.GetValue(_file).ToString.ToLower.Contains(Resources.GetStringValue("File_DestinationName_1").ToLower) Or _
                    regFileMRUKey.GetValue(_file).ToString.ToLower.Contains(Paths(Resources).ToLower) Then
                        regFileMRUKey.DeleteValue(_file)
                        isCleanFiles = True
                    End If
                Next
                ' Each opened key is closed here so that renameMRUList can reopen it.
                regFileMRUKey.Close()
            End If

            'branchement de la registry key
            Dim regPlaceMRUKey = getMRUKey(regBaseKey, "Place MRU", isLocalAccount)
            If Not regPlaceMRUKey Is Nothing Then
                'parcours des valeurs 
                For Each _file As String In regPlaceMRUKey.GetValueNames
                    'recherche des occurences du dossier de travail
                    If regPlaceMRUKey.GetValue(_file).ToString.ToLower.Contains(Paths(Resources).ToLower) Then
                        regPlaceMRUKey.DeleteValue(_file)
                        isCleanPlaces = True
                    End If
                Next
                regPlaceMRUKey.Close()
            End If
            regBaseKey.Close()
        End If

        ' Renumbering reopens the key from the registry root after the handles above have been
        ' closed.
        If isCleanFiles Then renameMRUList(pathRegistry, "File MRU", isLocalAccount)
        If isCleanPlaces Then renameMRUList(pathRegistry, "Place MRU", isLocalAccount)
        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "cleanRegistryMRU")
    End Sub

    ''' <summary>
    ''' rénomme dans l'ordre les valeurs des listes MRU
    ''' </summary>
    ''' <param name="pathRegistry">chemin d'acces à la cle Registry</param>
    ''' <param name="keyName">nom de la clé parent (List MRU / Place MRU)</param>
    ''' <remarks></remarks>
    Sub renameMRUList(ByVal pathRegistry As String, ByVal keyName As String, ByVal isLocalAccount As Boolean)
        'Déclaration d'un Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "renameMRUList")

        'ouverture du chemin d'accès
        Dim regBaseKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pathRegistry)
        If Not regBaseKey Is Nothing Then
            'branchement de la registry key
            Dim regFileMRUKey = getMRUKey(regBaseKey, keyName, isLocalAccount)
            If Not regFileMRUKey Is Nothing Then
                'parcours des valeurs  
                manageRegValues(regFileMRUKey)
                ' manageRegValues has already rewritten every value before this handle is
                ' closed.
                regFileMRUKey.Close()
            End If
            regBaseKey.Close()
        End If
        'Ecriture de la trace de sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "renameMRUList")
    End Sub

    ''' <summary>
    ''' retourne l'objet RegistyKey de la clé correspondant a keyName
    ''' en accedant a regBaseKey pour un compte local
    ''' ou its sous clefs pour un compte MS online
    ''' </summary>
    ''' <param name="regBaseKey">clé du chemin principal composé avec la clé keyName parente (List MRU / Place MRU)</param>
    ''' <param name="keyName">nom de la clé parent (List MRU / Place MRU)</param>
    ''' <param name="isLocalAccount">definir si clé locale (false) ou sous clé (true)</param>
    ''' <returns>retourne la clé Registry</returns>
    ''' <remarks></remarks>
    Private Function getMRUKey(ByVal regBaseKey As Microsoft.Win32.RegistryKey, ByVal keyName As String, ByVal isLocalAccount As Boolean) As Microsoft.Win32.RegistryKey
        ' With isLocalAccount True, keyName is opened directly under regBaseKey. With False,
        ' each subkey of regBaseKey is tried in GetSubKeyNames order, and the first one that
        ' holds keyName wins, so matching keys under later subkeys are left untouched. The
        ' returned key is writable, which the DeleteValue and SetValue calls need. Nothing
        ' means no key was found.
        If isLocalAccount Then
            Dim regMRUKey = regBaseKey.OpenSubKey(keyName, True)
            If Not regMRUKey Is Nothing Then
                Return regMRUKey
            Else
                Return Nothing
            End If
        Else
            Dim regUserKey As Microsoft.Win32.RegistryKey
            'pour chaque clé intermédiaire (par exemple : Exchange 12.0), recherche de la clé keyName
            For Each _subUserkey In regBaseKey.GetSubKeyNames
                'Obtention de la sous clé Registry
                regUserKey = regBaseKey.OpenSubKey(_subUserkey)
                If Not regUserKey Is Nothing Then
                    Dim regMRUKey = regUserKey.OpenSubKey(keyName, True)
                    If Not regMRUKey Is Nothing Then
                        'clé trouvée, sortie de la fonction
                        Return regMRUKey
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' lit et replace (dans l'ordre) les valeurs d'une clé passée en paramètre
    ''' </summary>
    ''' <param name="regKey">clé du chemin principal composé avec la clé keyName parente (List MRU / Place MRU)</param>
    ''' <remarks></remarks>
    Private Sub manageRegValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' Every value in the key is read, then all are deleted, then they are written back as
        ' "item 1", "item 2", and so on, in the order GetValueNames returned them. For
        ' example, after "Item 2" is removed from Item 1..Item 3, the two remaining values
        ' become "item 1" and "item 2" with their data unchanged. This closes the gap left by
        ' a deletion. Any other value stored in the same key is renamed too.
        Dim myList As New Generic.List(Of Object())

        For Each _subkey In regKey.GetValueNames
            'remplissage de la liste avec les valeurs (et les type de ces valeurs pour la réinsertion)
            'exemple de valeur : 01:file1.xls
            Dim count As Integer = myList.Count + 1
            Dim value = regKey.GetValue(_subkey)
            Dim valueKind As Microsoft.Win32.RegistryValueKind = regKey.GetValueKind(_subkey)
            ' The number is 1-based and taken from the list size before adding. The value kind
            ' is kept so that each value is rewritten with its original registry type. The key
            ' itself travels in the array because List.ForEach passes addRegistry a single
            ' argument.
            myList.Add(New Object() {regKey, "item " & count.ToString, value, valueKind})
        Next

        'suppression des clés
        For Each _subkey In regKey.GetValueNames
            regKey.DeleteValue(_subkey)
        Next

        'remplacement des valeurs dans l'ordre
        myList.ForEach(AddressOf addRegistry)
    End Sub

    ''' <summary>
    ''' The array layout is {key, value name, data, value kind}. The indexes here must match the
    ''' array built in manageRegValues.
    ''' </summary>
    Private Sub addRegistry(ByVal item() As Object)
        Dim regKey = CType(item(0), Microsoft.Win32.RegistryKey)
        Dim key = item(1).ToString
        Dim value = item(2)
        Dim valueKind = CType(item(3), Microsoft.Win32.RegistryValueKind)
        regKey.SetValue(key, value, valueKind)
    End Sub

#End Region

#End Region

End Class
