Partial Friend Class AU3x8603
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Nothing until PreInit gets past its ready-state check; Init and TestComplete both use
    ''' it, so they depend on a successful PreInit.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in Init when the working copy is opened; all PreTest checks go against this
    ''' reference.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    Private leftInitShape As Single
    Private topInitShape As Single

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Later members take consecutive values, so Init_Error is 74521824 and
        ''' isEllipseOk_Error is 74521829. These numbers travel in ErrorNumber, so adding or
        ''' reordering members changes them.
        ''' </summary>
        AU3x8603_PreInit_Error = 74521823
        AU3x8603_Init_Error
        AU3x8603_InitComplete_Error
        AU3x8603_PreTest_Error
        AU3x8603_Test_Error
        AU3x8603_TestComplete_Error
        AU3x8603_isEllipseOk_Error
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ' Bloc de code ajouté par soit via le wizard soit de façon manuelle.
    ' ----------------------------------------------------------------------
    ' Ne pas modifier ce bloc de code, c'est lui qui permet la  
    ' la régénération et la synchronisation du modèle.
    ' PERMET A LA SYNCHRONISATION DU WIZARD DE DETECTER LA PROPRIETE "Paths", 
    ' ALLIANT LA CLASSSE 3 A LA CLASSE 2 DU DEVELOPPEMENT.
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base Paths; reads and writes go straight to pioPaths.
            Paths = Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
    ' ----------------------------------------------------------------------

    ''' <summary>Tâches à effectuer avant l'initialisation de votre projet</summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, including early returns and throws, calls FinTrace so each
        ' DebutTrace keeps its matching end.
        Tools.TraceHelp.DebutTrace(ME.GetType.ToString, "PreInit")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A state other than ReadyForTraitment is handed back as it is and the remaining
            ' preparation is skipped.
            If (Not state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreInit")
                Return state
            End If

            'Liste des fichiers à la racine du produit incluant l'exercice.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Runs after the product folder has been emptied, so files left by an earlier run
            ' are gone first.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch excWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreInit")
            Throw
        Catch exc As Exception
            ' Any other exception is wrapped with this phase's number, keeping the original
            ' exception as the inner cause.
            Dim responseException As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + ME.GetType.ToString, exc)
            responseException.ErrorNumber = enuExceptionNumber.AU3x8603_PreInit_Error
            Trace.TraceError("Error : " & responseException.ToString)
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreInit")
            Throw responseException
        End Try

        Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreInit")
        ' The base PreInit is reached only on the success path.
        Return MyBase.PreInit() 'Doit sortir à la fin de cette méthode sauf cas d'erreur.
    End Function

    ''' <summary>
    ''' Tâches relatives à l'initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(ME.GetType.ToString, "Init")
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try


            'Création des informations liées à l'action de copie pour le fichier (Copie du fichier temporaire dans le répertoire de travail)
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The exercise is opened from a copy in the working folder; the copy overwrites
            ' any file of the same name already there.
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' File_DestinationName_1 is also the name opened below and retrieved in PreTest,
            ' so all three must resolve to the same working file.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            'Copie des fichiers listés dans la collection (Sur copie si le fichier existe déjà dans le dossier de destination)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Ouvrir le fichier en mode édition
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Activer le document
            document.Activate()

            'Positionnement de la vue à la racine de la page
            My.Component.Init.ManageInitialView(Me.Paths)

            'Enregistre les paramètres user contenus dans le fichier .LST
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Eventuels traitement finaux
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch excWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "Init")
            Throw
        Catch exc As Exception
            Dim responseException As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " + ME.GetType.ToString, exc)
            responseException.ErrorNumber = enuExceptionNumber.AU3x8603_Init_Error
            Trace.TraceError("Error : " & responseException.ToString)
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "Init")
            Throw responseException
        Finally
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(ME.GetType.ToString, "Init")
        ' The base Init is reached only when the copy, open and setup steps all succeeded.
        Return MyBase.Init() 'Doit être exécuté a la fin de votre traitement sauf cas d'erreur.
    End Function


    ''' <summary>
    ''' Tâches à effectuer avant l'exécution du test sur l'EXE
    ''' Traitement chargé de finaliser la mise en place du contexte de réalisation du test + contrôle
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(ME.GetType.ToString, "PreTest")

        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ''''''''''''''''
            ' TRAVAIL COMMUN 
            ''''''''''''''''
            state = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' Checks run in this order and the first state other than ReadyForTraitment is
            ' returned, so each later check only sees a document that passed the earlier ones.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
            Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            '-------------------------------------------------------
            'Rappel pour avoir le focus sur Microsoft Word 
            My.Component.ApplicationManager.Activate()

            '-------------------------------------
            'Récupérer le document de travail
            '-------------------------------------
            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            ' The retrieved document must still be the active one before the view and content
            ' checks run.
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            'Vue mise en page
            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            ' The bookmark named "e01" must exist in the working document; without it PreTest
            ' stops here.
            state = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérification des objets d'une page
            state = My.Component.PreTest.hasShapesOk(Me.Resources, Me.document)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If

            ' Runs last, only once the shape check on the page has passed.
            state = isEllipseOk(Me.document)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
                Return state
            End If
        Catch excWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim responseException As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré-test de la classe : " + ME.GetType.ToString, exc)
            responseException.ErrorNumber = enuExceptionNumber.AU3x8603_PreTest_Error
            Trace.TraceError("Error : " & responseException.ToString)
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
            Throw responseException
        End Try

        Tools.TraceHelp.FinTrace(ME.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check passed.
        Return MyBase.PreTest()
    End Function


    ''' <summary>Traitement chargé de terminer le test (fermeture du document de travail, restauration des paramètres,...)</summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(ME.GetType.ToString, "TestComplete")

        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            '''''''''''''''''
            ' TRAVAIL COMMUN 
            '''''''''''''''''
            state = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A run that stopped before initialization can still leave copies open in the
                ' working folders, so they are closed anyway. If that close fails, its state
                ' is returned instead of NotInitializedYet.
                If state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restoration runs only when CommonTasks succeeded, so an early return leaves
            ' document and user parameters as they are. This step comes before the working
            ' file is closed.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermeture des fichiers des dossiers.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
                Return state
            End If

            'Exécute soit l'action finale soit l'actions exécutées dons PostTest
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
                Return state
            End If
        Catch excWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim responseException As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase du testcomplete de la classe : " + ME.GetType.ToString, exc)
            responseException.ErrorNumber = enuExceptionNumber.AU3x8603_TestComplete_Error
            Trace.TraceError("Error : " & responseException.ToString)
            Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
            Throw responseException
        End Try

        Tools.TraceHelp.FinTrace(ME.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every closing and restoring step
        ' succeeded.
        Return MyBase.TestComplete()
    End Function

End Class
