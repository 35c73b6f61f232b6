' Drives one Word exercise through the host's assigned-unit phases: PreInit, Init, PreTest and
' TestComplete. PreInit validates the application, empties the initial-view folder and saves the
' user's parameters. Init copies source files into the working and initial-view folders, opens the
' copied document in Word and prepares the view. PreTest runs a chain of precondition checks, and
' TestComplete restores the saved parameters and closes every file. The fields carry state between
' phases, so PreInit must run before Init, and Init before PreTest and TestComplete.
Option Explicit On
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Each override ends by calling its MyBase counterpart, but only on the success path. A non-Ok
''' ReadyState is returned early instead, and any exception leaves through the Catch blocks.
''' </summary>
Friend Class AU3x8412
    Inherits AssignedUnitModel

#Region "Definition des variables"
    ''' <summary>
    ''' Filled by PreInit at its last step. It is then handed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete. It stays Nothing if PreInit
    ''' returned early or failed before that step.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the copied document and passed to the PreTest checks. It is Nothing
    ''' until Init reaches the Open call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Word's style count for the document, read right after it is opened in Init. It stays 0
    ''' before that.
    ''' </summary>
    Private initialStylesCount As Integer = 0
#End Region

#Region "Interface"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps the base field pioPaths. The getter casts it to Component.Paths, so CType throws at
    ''' run time if the field holds an incompatible object. The setter stores the value without
    ''' checks.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        '**************************************************
        'Permet d'affecter des valeurs 
        '**************************************************
        Set(ByVal path As Component.Paths)
            Me.pioPaths = path
        End Set
        '**************************************************
        'Permet de récupérer les valeurs 
        '**************************************************
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Stops at the first failed step. Validation, folder cleanup, common tasks and parameter
    ''' saving run in that order.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        '**************************************************
        'Trace à l'intérieur de la procédure
        '**************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim Reponse As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim RN_Module_enuTypeDeModule As String

            ' On a non-Ok answer nothing else runs: the folder is not emptied and userParameters
            ' stays Nothing.
            Reponse = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Reponse
            End If

            ' Clears the same folder that Init later fills with the two blank files, so leftovers
            ' from an earlier run are gone before the copy.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' The host's process name is what is passed to CommonTasks as the module type.
            RN_Module_enuTypeDeModule = Me.Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(RN_Module_enuTypeDeModule, Me.Resources)

            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception already of the application's own type is rethrown unchanged, which
            ' keeps its error number. Any other exception is wrapped below with the PreInit code.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch e As Exception
            ' The original exception becomes the inner exception, so its stack trace stays
            ' reachable from the traced message.
            Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8412_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when validation returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Two copy passes run first because the Open call needs the working copy to exist already.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        '******************************************************************
        'Pattern d'initialisation de l'unité affectée :
        '1 - Création (si nécessaire) des dossiers de travail
        '2 - Copie Fichiers sources / fichiers de travail
        '3 - Zone de code devant exécuter les opérations spécifiques à l'unité affectée
        '******************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can reach them on every exit path.
        Dim FI_P4_DocumentComplet_Source As Client.Plugin.Base.Component.FileInfos
        Dim FI_projetVierge_Source As Client.Plugin.Base.Component.FileInfos
        Dim FI_documentVierge_Source As Client.Plugin.Base.Component.FileInfos
        Try
            '*********************************************************
            ' 2 - Copie Fichiers sources / fichiers de travail
            '*********************************************************
            '*********************************************************
            ' contient le dossier de travail
            '*********************************************************
            Dim FI_WorkingDirectory As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            ' Files are copied from the component's source path into the working folder computed
            ' from the resources.
            FI_WorkingDirectory.SourceFolder = Me.Paths.SourceFilePath
            FI_WorkingDirectory.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            '*********************************************************
            ' -> fichiers sources / fichier de travail
            '               tous les fichiers sources qui apparaissent
            '               dans le tableau sont copié dans le dossier
            '               de travail.
            '               La collection FileInfosList de  l'objet FI_WorkingDirectory
            '               permet de renseigner les fichiers à copier
            '*********************************************************
            FI_P4_DocumentComplet_Source = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_3"), Me.Resources.GetStringValue("File_DestinationName_3"))

            ' Each FileInfos pairs a source name with a destination name read from resource keys.
            ' The key suffix 3 is the document opened below and the one PreTest expects.
            FI_WorkingDirectory.FileInfosList.Add(FI_P4_DocumentComplet_Source)


            ' Copies every entry in FileInfosList. This first pass has only the suffix-3 file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FI_WorkingDirectory)

            '*********************************************************
            ' Labo IHM
            '*********************************************************
            Dim FI_WorkFolder_InitialView As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            FI_WorkFolder_InitialView.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the folder that PreInit emptied, so it holds only these two
            ' copied files afterwards.
            FI_WorkFolder_InitialView.DestinationFolder = Me.Paths(Me.Resources, False)

            FI_projetVierge_Source = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FI_documentVierge_Source = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))

            FI_WorkFolder_InitialView.FileInfosList.Add(FI_projetVierge_Source)
            FI_WorkFolder_InitialView.FileInfosList.Add(FI_documentVierge_Source)

            Client.Plugin.Base.Component.FileSystem.FileCopy(FI_WorkFolder_InitialView)

            '***************************
            'Opération spécifique à l'unité affectée
            '***************************
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_3")))
            ' The path is rebuilt from the same File_DestinationName_3 key, so Word opens the copy
            ' made at the first pass. Activating it makes it the active document, which PreTest
            ' later verifies with IsDocumentActive.
            Me.document.Activate()
            'Count
            Me.initialStylesCount = Me.document.Styles.Count

            ' The view is set up first, then the document parameters are saved from
            ' userParameters, then the final tasks run. SaveParamDocument relies on userParameters
            ' set by PreInit.
            My.Component.Init.ManageInitialView(Me.Paths)
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch e As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8412_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae

        Finally
            ' Runs on success and on both rethrow paths, clearing the local FileInfos references.
            FI_P4_DocumentComplet_Source = Nothing
            FI_projetVierge_Source = Nothing
            FI_documentVierge_Source = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Only reached when every step above completed without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Checks run as a chain, and the first non-Ok answer is returned at once. For example, if
    ''' GetDocument fails, IsDocumentActive, ViewIncorrect and BookmarkExists never run.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        '******************************************************************
        'Pattern de pré-test de l'unité affectée :
        '1 - Tache commune 
        '2 - Activer le l'Applicaiton
        '2 - Ouverture du fichier
        '3 - Zone de code devant vérifier les pré - conditions avant de réaliser le test de l'unité affectée
        '******************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim Reponse As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The False flag is the same value passed to TestComplete.CommonTasks.
            Reponse = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Reponse
            End If

            ' Word is brought to the front before any check that inspects the document or the
            ' view.
            My.Component.ApplicationManager.Activate()

            ' Receives the document field, the expected working-file path built from the same key
            ' used in Init, and the paths. This lets it match the open document against that file.
            Reponse = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_3")), Me.Paths)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Reponse
            End If

            Reponse = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Reponse
            End If

            Reponse = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Reponse
            End If

            ' The exercise requires the bookmark named e01 in the document. Its absence ends
            ' PreTest with the answer from BookmarkExists.
            Reponse = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Reponse
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch e As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8412_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when all five checks answered Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Cleanup phase. It restores the saved settings, closes files and returns the first non-Ok
    ''' answer.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim Reponse As Client.Plugin.Base.AssignedUnit.ReadyState

            Reponse = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None answer still triggers closing every file in the working and initial-view
                ' folders. If that close fails, its answer replaces the original one. Any other
                ' non-Ok state returns without closing files.
                If Reponse.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim Reponse1 As Client.Plugin.Base.AssignedUnit.ReadyState
                    'Fermeture des fichiers ouverts
                    Reponse1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If Reponse1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return Reponse1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Reponse
            End If

            '***************************
            'Opération spécifique à l'unité affectée
            '***************************
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            ' Document parameters are restored before the working file is closed. The argument 3
            ' matches the suffix of the resource keys for the document opened in Init.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 3)

            ' fermeture fichier sources 
            Reponse = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' On failure here, RestoreUserParameters and the folder sweep below are skipped.
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Reponse
            End If

            ' Puts back the user parameters captured in PreInit. If PreInit never reached
            ' SaveUserParameters, the value passed here is Nothing.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermeture des fichiers ouverts
            Reponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' Sweeps both folders that Init copied into, so no file from this unit stays open in
            ' Word.
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Reponse
            End If
            '***************************
            'Tache de fin
            '***************************
            Reponse = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' Final tasks run only after every file has been closed successfully.
            If Reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Reponse
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch e As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8412_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step answered Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Groups a font name and size with the paragraph left indent, line spacing and spacing
    ''' measures, each stored as Single.
    ''' </summary>
    Public Structure Style
        Public FontName As String
        Public FontSize As Single
        Public ParagraphLeftIndent As Single
        Public ParagraphLineSpacing As Single
        Public ParagraphSpace As Single
    End Structure

    ''' <summary>
    ''' Each phase's Catch block stamps its own code on the wrapped exception. The values run in
    ''' consecutive order across the phases.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8412_PreInit_Error = 74521669
        AU3x8412_Init_Error = 74521670
        AU3x8412_InitComplete_Error = 74521671
        AU3x8412_PreTest_Error = 74521672
        AU3x8412_Test_Error = 74521673
        AU3x8412_TestComplete_Error = 74521674
    End Enum

End Class
