Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Attribute
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

''' <summary>
''' Runs in phase order: PreInit saves the user parameters, Init copies the exercise files and
''' opens the first one, PreTest checks that Word is ready, and TestComplete restores settings
''' and closes files. Init and TestComplete both use the parameters saved in PreInit, so PreInit
''' must run first.
''' </summary>
Friend Class AU3x8221
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumération des différents message d'erreurs liées à l'unité assignée
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>Erreur dans PreInit</summary>
        AU3x8221_PreInit_Error = 74521496
        ''' <summary>Erreur dans Init</summary>
        AU3x8221_Init_Error = 74521497
        ''' <summary>Erreur dans InitComplete</summary>
        AU3x8221_InitComplete_Error = 74521498
        ''' <summary>Erreur dans PreTest</summary>
        AU3x8221_PreTest_Error = 74521499
        ''' <summary>Erreur dans Test</summary>
        AU3x8221_Test_Error = 74521500
        ''' <summary>Erreur dans TestComplete</summary>
        AU3x8221_TestComplete_Error = 74521501
    End Enum

#Region "Accesseurs"
    ''' <summary>
    ''' Accesseurs pour importer automatiquement le GUID
    ''' </summary>
    ''' <value>AssignedStamp_GUID</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another type. A Nothing
            ' value passes through as Nothing.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Attributs"
    ''' <summary>
    ''' Paramètres utilisateurs (sauvegarde)
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters
    ' Objet de Gestion du document Word
    Private documentManager As New Tools.DocumentManager()
    ' Document Word à manipuler
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Méthodes surchargées"
    ''' <summary>
    ''' Méthode de pré-initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Teste que l'on a les versions d'Office et de Windows autorisées
            Dim state = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On an unsupported Office or Windows setup, this returns before the working
            ' folder is emptied or Word is closed, so nothing on disk or in Word is touched.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            ' on vide le dossier système de travail d'Jalralor
            FileSystem.EmptyTheFolder(Paths.SourceFolder(Me.Resources, False))

            ' on ferme Word s'il est ouvert
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Sauvegarde les paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch windowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown as is so it keeps the error number set
            ' where it was raised. Only other exceptions are wrapped with this unit's number.
            Throw

        Catch ex As Exception
            ' The original exception is kept as the inner exception, so the traced text below
            ' includes its details.
            Dim applicationException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)

            applicationException.ErrorNumber = enuExceptionNumber.AU3x8221_PreInit_Error
            Trace.TraceError("Error : " & applicationException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw applicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit is reached only when every step above succeeded. An early non-Ready
        ' state is returned without calling it.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Initialise la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' These are declared outside the Try so the Finally block can reach them on every exit
        ' path, including a throw.
        Dim fileInfoJalralorWord As FileInfos
        Dim fileInfoWord As FileInfos

        Try
            ' Prépare la copie des fichiers
            Dim folderInfos As New FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Fichier document Word JalralorCms
            fileInfoJalralorWord = New FileInfos( _
                 Me.Resources.GetStringValue("File_SourceName_1"), _
                 Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Fichier document Word
            ' Le nom du fichier à tester. Lecture dans le fichier de ressources. 
            fileInfoWord = New FileInfos( _
                 Me.Resources.GetStringValue("File_SourceName_2"), _
                 Me.Resources.GetStringValue("File_DestinationName_2"))

            ' Ajout des fichiers dans la liste
            folderInfos.FileInfosList.Add(fileInfoJalralorWord)
            ' File 1 is the only one opened and checked in later phases. File 2 is just copied
            ' next to it in the working folder.
            folderInfos.FileInfosList.Add(fileInfoWord)

            ' Copie les fichiers dans le dossier Jalralor\Working
            FileSystem.FileCopy(folderInfos)

            ' Chargement du document JalralorCms
            Me.document = My.Component.ApplicationManager.Application.Documents.Open( _
               Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The opened document is made active here because PreTest rejects the unit when
            ' this document is not the current one.
            Me.document.Activate()

            ' Active l'onglet Accueil et la vue bureau
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Modifie les paramètres du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            ' tâches de fin d'initialisation
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch windowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8221_Init_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw windowsApplicationException

        Finally
            ' Runs on success and on both rethrow paths, after the catch blocks have traced
            ' the end of Init.
            fileInfoJalralorWord = Nothing
            fileInfoWord = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The base Init is reached only when the copy, the open and the view setup all
        ' finished without an exception.
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Mettre ici le code de vérification de l'initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch windowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Throw New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8221_InitComplete_Error}
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Mettre ici le code qui s'exécute avant le test
    ''' et qui ne fait pas partie du test lui-même
    ''' (ex: récupération des OleDocuments ...)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' effectue des vérifications communes / chaque UA
            Dim state = My.Component.PreTest.CommonTasks(Resources, False)
            ' Si une erreur est trouvée, alors on cesse de tester
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Word is brought to the front before the document is fetched and its active state
            ' is checked.
            My.Component.ApplicationManager.Activate()

            ' Chargement du document à manipuler
            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Si une erreur est trouvée, alors on cesse de tester
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Recherche s'il s'agit du document courant
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            ' Si une erreur est trouvée, alors on cesse de tester
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '***********************************************************************************
            ' Vérifie si l'affichage est correct avant de commencer la phase de test
            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            ' The display is checked only after the document is known to be active, because
            ' the view being checked belongs to that document.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Vérifie l'existence des Signets dans le document
            state = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            ' Bookmark "e01" must be present in the opened document. If it is missing, the
            ' returned state stops the test before the test phase starts.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

        Catch windowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8221_PreTest_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw windowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Fin du test : restauration des paramètres et fermeture des fichiers
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try


            ' effectue des vérifications communes / chaque UA
            Dim state = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Met à jour que le code qui doit être exécuté avant la fermeture des documents
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Working-folder files are closed early only for a NotReady state; other
                    ' non-Ready states return at once. If closing fails, its state is returned
                    ' in place of the original one.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state

            End If

            ' Document parameters are restored while the working file is still open. User
            ' parameters are restored only after the other open files have been closed.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            ' Ferme correctement le fichier de travail sans enregistrer les modifications
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)
            '' ferme les autres fichiers ouverts et non sauvegardés
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' remet les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' ferme les fichiers des dossiers de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' This closes any files still open in the working folder and in the system folder
            ' emptied during PreInit, after the user parameters have been put back.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Tâches de fin 
            state = My.Component.TestComplete.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

        Catch windowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8221_TestComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw windowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete is reached only when every close and restore step returned
        ' Ready.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
