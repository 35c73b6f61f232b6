' Runs one Word exercise unit through the lifecycle its base class defines, from PreInit to
' TestComplete, wrapping each phase in paired start and end traces. PreInit validates the
' application, empties the session folder and saves user parameters. Init copies the source file
' into the working folder, opens and activates it, and saves document parameters. PreTest gates on
' several checks before Test scores whether the active window's magnifier is on. TestComplete
' restores parameters and closes files. The userParameters field is shared from PreInit to
' TestComplete and the document field from Init to Test, so the phases must run in that order.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word


Friend Class AU3x8118
    Inherits AssignedUnitModel

#Region " Champs "

    ''' <summary>
    ''' Déclaration des numéros d'exception
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value becomes the ErrorNumber of the WindowsApplicationException built when an
        ''' unexpected exception escapes the matching lifecycle override, one value per override.
        ''' </summary>
        [AU3x8118_PreInit_Error] = 74521338
        [AU3x8118_Init_Error] = 74521339
        [AU3x8118_InitComplete_Error] = 74521340
        [AU3x8118_PreTest_Error] = 74521341
        [AU3x8118_Test_Error] = 74521342
        [AU3x8118_TestComplete_Error] = 74521343
    End Enum

    ''' <summary>
    ''' Tableau de paramètres pour les paramètres utilisateurs
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Document de l'application utilisée
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region " Proprietes "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Accessor sur la property pioPaths permettant de typer un objet de l'application
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' The cast reads the base field pioPaths as the Word component's Paths type, so every
            ' path lookup in this class goes through that type; CType fails if pioPaths holds an
            ' incompatible object.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            ' Writing to pioPaths means base class code that reads the field sees the same object
            ' as this property.
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Tâches à réaliser lorsque les certificats sont validés
    ''' </summary>
    ''' <returns> ReadyState </returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, whether a return or a throw, calls FinTrace with the same method
        ' name so start and end traces stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim pioReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Validation de l'application
            ' --------------------------------------------------------------------------------------------
            pioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok is returned as is, so the folder cleanup, common tasks and
            ' parameter saving below are skipped and userParameters is left unset.
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            ' Nettoyage des fichiers résiduels dans le dossier de travail de la session utilisateur
            ' ---------------------------------------------------------------------------------------------------
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Tâches communes à réaliser durant la phase de PréInit
            ' ---------------------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Paramètres utilisateur à sauvegarder
            ' --------------------------------------------------------------------------------
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit number, logged through
            ' Trace.TraceError and then thrown, so callers see a single exception type.
            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_PreInit_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e1

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the state returned comes from the base class, not from the earlier validation
        ' result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Tâches à réaliser à l'initialisation
    ''' </summary>
    ''' <returns> ReadyState </returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos 'reférence sur un DTO complexe dont la Gestion est déléguée au composant FileSystem
        Dim pioFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos 'reférence sur un DTO simple dont la Gestion est déléguée au composant FileSystem

        Try
            'Copie du fichier source vers le dossier de travail
            '---------------------------------------------------
            oFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            pioFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(pioFiles)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Chargement du document de travail
            ' --------------------------------------------------------------------------------
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the document makes its window Word's active window, which InitComplete
            ' and Test reach only through ActiveWindow.
            Me.document.Activate()

            ' Initialiser la vue
            '----------------------------------------
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Sauvegarde des paramètres du document
            ' ---------------------------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(Me.userParameters)

            ' Tâches communes à réaliser en fin d'initialisation
            ' ---------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_Init_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e1

        Finally
            ' Libération de la mémoire occupée par les variables
            ' ---------------------------------------------------------------------------------------------
            pioFiles = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tâches à réaliser lorsque l'initialisation est terminée
    ''' </summary>
    ''' <returns> ReadyState </returns>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Sets the active pane to fit the page best; it acts on whatever window is active,
            ' which is the document activated in Init.
            My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit = Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' The message text matches the Init one, so only the InitComplete number tells this
            ' failure apart in logs.
            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_InitComplete_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e1

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Tâches à réaliser pour valider les données avant le test
    ''' </summary>
    ''' <returns> ReadyState </returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim pioReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Tâches communes à réaliser avant le test
            ' --------------------------------------------------------------------------------------------------
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Activation de l'application
            ' ----------------------------------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            ' Récupération du document
            ' ---------------------------------------------------------------------------------
            pioReadyState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Validation de la fenêtre active
            ' ---------------------------------------------------------------------------------------------
            pioReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState   ' Erreur
            End If

            ' Vérifier que le bookmark e01 est présent
            ' ---------------------------------------------------------------------------------------------
            pioReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_PreTest_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e1

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all four checks returned Ok; the final state then comes from the base
        ' class.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Tests spécifiques à cette unité exercice
    ''' </summary>
    ''' <param name="result">Retourne le résultat du test sous la forme Pourcentage de réussite : Message de feedback</param>
    ''' <returns> ReadyState </returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new result is assigned before any check, so the caller's ByRef variable never keeps a
        ' previous result, even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Vérifier que la loupe est activée
            '-----------------------------------------------------------------------
            If Not My.Component.ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' This early return still runs the Finally below, so the document field is cleared
                ' on the failing branch too.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_Test_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e1

        Finally

            ' Libération de la mémoire occupée par les variables
            ' ---------------------------------------------------------------------------------------------
            Me.document = Nothing

        End Try
        ' Only the passing branch reaches here, which is why this end trace carries "Ok" while the
        ' failing branch traced the response key.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Tâches à réaliser lorsque le test est achevé
    ''' </summary>
    ''' <returns> ReadyState </returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim pioReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            ' Tâches communes à réaliser en fin de test
            ' ------------------------------------------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' Traitement particulier de la fermeture des documents
            ' --------------------------------------------------------------------------------
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is None, every file in the working folder and in the second path
                ' is closed first. If that close fails its state is returned; otherwise the
                ' original None is returned. Example: None then close Ok gives None.
                If pioReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim pioCloseReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If pioCloseReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioCloseReadyState
                    End If

                End If
                ' Any non-Ok state other than None skips the close attempt and is returned
                ' directly.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Restauration des paramètres du document
            ' --------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Méthode CloseWorkingFile pour fermer le document
            ' --------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des autres fichiers
            ' --------------------------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before user parameters are restored and before the
            ' folder-wide close runs.
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Restauration des paramètres utilisateur
            ' --------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Fermeture de tous les fichiers dans les dossiers de travail et source
            ' --------------------------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Tâches communes à réaliser en fin de test
            ' ------------------------------------------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' Final tasks run last, after all files are closed; a non-Ok state is returned instead
            ' of the base result.
            If pioReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

        Catch ex1 As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim e1 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            e1.ErrorNumber = enuExceptionNumber.AU3x8118_TestComplete_Error
            Trace.TraceError("Error : " & e1.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e1

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every step above succeeded; the state returned then comes from the
        ' base class.
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
