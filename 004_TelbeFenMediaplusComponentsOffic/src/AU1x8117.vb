Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools


''' <summary>
''' Exercise unit that copies a practice database into the working folder, opens it in Access and
''' scores whether the learner set a database password. Each phase override logs entry and exit,
''' returns early on any non-OK ReadyState and wraps unexpected exceptions under its own error
''' number.
''' </summary>
Friend Class AU1x8117
    Inherits AssignedUnitModel


#Region "Variables"
    ' ********************************************************************************************
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Used by PreInit to empty the working folder before the practice file is copied there.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox

#End Region

#Region "Enumérations"
    ' ********************************************************************************************

    ' Enumération des numéros d'exception de la classe
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' One number per phase, so a traced ErrorNumber tells which phase failed. The values are
        ''' consecutive; a new entry needs a value that no other entry in this enum uses.
        ''' </summary>
        AU1x8117_preinit_error = &H4739B7C
        AU1x8117_init_error = &H4739B7D
        AU1x8117_initcomplete_error = &H4739B7E
        AU1x8117_pretest_error = &H4739B7F
        AU1x8117_test_error = &H4739B80
        AU1x8117_testcomplete_error = &H4739B81

    End Enum

#End Region

#Region "Properties"
    ' ********************************************************************************************


    ' ID des functions
    Public Overrides ReadOnly Property Guid() As Guid

        Get


            Return New Guid()

        End Get

    End Property

    ''' <summary>
    ''' Chemins d'accès à certains fichiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Paths
        Get
            ' Shadows hides the base member only for references typed as this class. Calls made
            ' through an AssignedUnitModel reference reach the base property and not this one,
            ' which reads and writes pioPaths.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"
    ' ********************************************************************************************

    ''' <summary>
    ''' Pré-initialisation de l'UA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        ' ******************************************************************

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' Initialisations avant exécution de la phase de préinit
            ' ----------------------------------------------------------------------------
            ' -> Initialisations avant l'exécution de la méthode de préinit
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(resources)

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Returns the failed initAU result to the caller as it is, without the later
                ' checks.
                FinTrace(Me.GetType().ToString(), "PreInit")

                Return result

            End If

            ' -> Vérification de l'application oi si elle diffère de l'application de l'UA
            result = My.Component.PreInit.IsValidApplication()

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "PreInit")

                Return result

            End If

            ' -> Vider le répertoire Workingfolder
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Exécution de la phase de préinit
            ' ----------------------------------------------------------------------------

            ' -> Sauvegarde des parametres dans la base de registre 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' -> Tâches communes
            My.Component.PreInit.CommonTasks()
            ' -> Sauvegarde du registre utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)
            ' -> Tâches finales
            My.Component.PreInit.FinalTasks(userParameters)


        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "PreInit")

            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' the ErrorNumber set where it was raised is kept. Any other exception is wrapped
            ' below with this phase's number.
            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_preinit_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "PreInit")

            Throw WAexc

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit is reached only when every step above completed without an early return
        ' or exception.
        Return MyBase.PreInit()

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Initialisation de l'UA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' ******************************************************************

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim filesInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' Initialisations avant exécution de la phase de l'Init
            ' ----------------------------------------------------------------------------
            ' -> Tâches communes 
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "Init")
                ' Retour de la méthode

                Return result

            End If

            ' Exécution de la phase de l'Init
            ' ----------------------------------------------------------------------------

            ' -> Déclaration des variables
            Dim foldersInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' -> Initialisation des variables
            foldersInfos.SourceFolder = Paths.SourceFilePath
            ' The key File_DestinationName_1 used here is also what the open call below, PreTest
            ' and TestComplete pass to Paths. If the key is renamed, all of those uses must change
            ' together.
            foldersInfos.DestinationFolder = Paths.WorkingFolder
            ' -> Constitution de la liste des fichiers à copier
            filesInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is copied. Adding a file means adding another FileInfos entry
            ' with its own source and destination keys.
            foldersInfos.FileInfosList.Add(filesInfos)
            ' -> Copie des fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)

            ' -> ouverture de la base
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))


            ' Runs only after the copied database has been opened, so any later step can rely on
            ' it being the current database.
            My.Component.Init.FinalTasks()


        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_init_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "Init")

            Throw WAexc

        Finally

            ' Libérer la mémoire de toutes les variables
            ' ----------------------------------------------------------------------------
            filesInfos = Nothing

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Initialisations existantes compléterées ultérierements par l'UA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' ******************************************************************

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Initialisations avant exécution de la phase de l'Init complete
            ' ----------------------------------------------------------------------------
            ' -> Tâches communes 
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "InitComplete")
                ' Retour de la méthode
                Return result
            End If

            ' Exécution de la phase de l'Init complete
            ' ----------------------------------------------------------------------------

            ' <tâches spécifiques de l'UA>
            result = My.Component.InitComplete.FinalTasks()
            ' <tâches spécifiques de l'UA>

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "InitComplete")
                ' Retour de la méthode
                Return result
            End If

        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_initcomplete_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw WAexc

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Précondition au test de l'UA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' ******************************************************************

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The order below matters. The application is activated first, then the open database is
        ' checked against the copied file, and only then is the screen taken out of design mode,
        ' before the final tasks run.
        Try

            ' Initialisations avant exécution de la phase de préinit
            ' ----------------------------------------------------------------------------
            ' -> Tâches communes
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "PreTest")
                ' Retour de la méthode
                Return result
            End If

            ' -> Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' -> contrôle que la bonne base est bien ouverte
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "PreTest")
                ' Retour de la méthode
                Return result
            End If

            ' -> contrôle que l'écran est en mode conception et si oui renvoi vers le mode exécution
            result = My.Component.PreTest.IsInEditMode(False)
            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "PreTest")
                ' Retour de la méthode
                Return result
            End If


            ' Exécution de la phase de préinit
            ' ----------------------------------------------------------------------------

            ' <tâches spécifiques de l'UA>
            result = My.Component.PreTest.FinalTasks()
            ' <tâches spécifiques de l'UA>

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "PreTest")
                ' Retour de la méthode
                Return result
            End If

        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_pretest_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "PreTest")

            Throw WAexc

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "PreTest")

        ' The base PreTest is reached only when all checks above returned OK.
        Return MyBase.PreTest()

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Test de l'UA
    ''' </summary>
    ''' <param name="result">Résutlat du test propre à l'UA</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' ******************************************************************


        ' Initialisation du retour 
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Exécution de la phase de test
            ' ----------------------------------------------------------------------------

            ' -> contrôle que la base de données est protégée par un mot de passe
            If hasCurrentDbPassWord() = False Then

                ' A missing password still ends the phase with ReadyState OK. The exercise counts
                ' as answered and only the score and message differ. Score is not set on this
                ' path, so it keeps whatever the freshly created Result holds.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                ' Ecrire dans la trace une entrée trace indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' Returns here, so the trace's final "Ok" exit entry below is written only on the
                ' success path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                'Constitution du résultat de test positif
                result.Score = 100
                ' Full marks are set only when hasCurrentDbPassWord returns True.
                result.Message = My.Component.Resources.AuResources.HtmlWellDone

            End If


            ' _____________________________________________________________________________________________________________________________

        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_test_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "Test")

            Throw WAexc

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Retour
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Postcondition au test - nettoyage - de l'UA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' ******************************************************************

        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Initialisations avant exécution de la phase de l'Init TestComplete
            ' ----------------------------------------------------------------------------
            ' -> Tâches communes 
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On PartiallyOK the files in the working folder are still closed before
                ' returning. Any other non-OK result returns at once without closing them. In both
                ' cases the database and user settings are not restored, because those steps come
                ' later.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' -> fermeture des fichiers ouverts (Bloc lié à un anachronisme instruction précéde un pb concernant l'application Word lorsque l'on utilise l'instruction version)

                    ' -> fermeture des fichiers ouverts
                    Dim resultDialogBox As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    ' Gestion du code retour
                    If resultDialogBox.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        ' Ecrire dans la trace une information indiquant la sortie de la méthode
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        ' Retour de la méthode
                        Return resultDialogBox

                    End If
                End If
                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Retour de la méthode
                Return result

            End If

            ' Exécution de la phase de l'Init TestComplete
            ' ----------------------------------------------------------------------------
            ' -> Restauration des paramètres descripteurs de la base 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Database parameters are restored before the practice file is closed. Its return
            ' value is not checked, so only an exception from this call stops the phase.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' -> fermeture des autres fichiers de la suite (au cas où il resterait des fichiers ouverts
            result = My.Component.TestComplete.CloseOtherFiles()
            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Retour de la méthode
                Return result

            End If


            ' -> Restauration du registre utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' -> fermeture des fichiers ouverts
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            ' Gestion du code retour
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ecrire dans la trace une information indiquant la sortie de la méthode
                FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Retour de la méthode
                Return result

            End If

            ' -> tâches finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wae As WindowsApplicationException

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch exc As Exception

            ' Création de l'exception applicative en y joignant les informations nécessaires
            Dim WAexc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), _
                exc)

            ' Attribuer un ID unique qui permettra d'identifier l'erreur
            WAexc.ErrorNumber = CLng(enuExceptionNumber.AU1x8117_testcomplete_error)

            ' -> On envoie l'exception dans le système de trace
            Trace.TraceError("Error : " & WAexc.ToString())

            ' Ecrire dans la trace une information indiquant la sortie de la méthode
            FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw WAexc

        End Try

        ' Ecrire dans la trace une information indiquant la sortie de la méthode
        FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every closing and restoring step above returned OK.
        Return MyBase.TestComplete()

        ' ******************************************************************

    End Function

    ''' <summary>
    ''' Tells whether the current database has a password by trying to change it from an empty
    ''' password to an empty one. DAO's NewPassword succeeds only when the old password given
    ''' matches the current one. Success therefore means the database has no password, and the new
    ''' value leaves it unchanged.
    ''' </summary>
    Private Function hasCurrentDbPassWord() As Boolean


        'Ecrire dans la trace une information indiquant l'entrée dans la méthode
        DebutTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")

        Try
            ' The result of this call is the whole test. If it succeeds, the database has no
            ' password and nothing has been modified.
            My.Component.ApplicationManager.Application.CurrentDb.NewPassword("", "")

            FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")
            Return False

        Catch excCOM As System.Runtime.InteropServices.COMException

            ' Only a COMException whose message equals the Var_MessageCodage resource, ignoring
            ' case, counts as protected. The check depends on the message text coming back from
            ' Access matching that resource word for word. Any other wording is scored as
            ' unprotected.
            If excCOM.Message.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_MessageCodage").ToLower Then

                FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")
                ' Protected: the empty old password was rejected with the expected message.
                Return True

            End If

            FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")
            ' Any other COM error is treated as no password, which the learner sees as a wrong
            ' answer. Exceptions that are not COMException are not caught here and reach Test's
            ' handler, which wraps them with the test error number.
            Return False

        End Try

    End Function

#End Region

End Class
