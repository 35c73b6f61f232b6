' Prepares, checks and tears down one Word working document for a test unit, following the base
' model's phase order. PreInit verifies the application, empties the target folder and saves the
' user parameters. Init copies the source file into the working folder, opens it in Word and keeps
' it in the document field. InitComplete and PreTest then check that document, and TestComplete
' restores the saved parameters and closes files. Each phase returns the first non-Ok ready state
' it meets, lets WindowsApplicationException through unchanged, and wraps any other error with
' that phase's number.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x8813

    Inherits AssignedUnitModel

#Region " Declarations "
#Region " Données membres "

    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete, so PreInit must run first; if PreInit
    ''' returns early, this stays Nothing.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    'Gestion du document pour le test
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region ' Données membres
#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths; a call such as Paths(Me.Resources, False) passes its arguments to
    ''' the default member of the returned Paths object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region ' Propriétés
#Region " Enumération "

    ''' <summary>
    ''' Holds one error number per phase, placed on the WindowsApplicationException that the
    ''' matching method builds from an unexpected error.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU3x8813_PreInit_Error = 74522098
        AU3x8813_Init_Error = 74522099
        AU3x8813_InitComplete_Error = 74522100
        AU3x8813_PreTest_Error = 74522101
        AU3x8813_Test_Error = 74522102
        AU3x8813_TestComplete_Error = 74522103

    End Enum ' enuExceptionNumber

#End Region ' Enumération
#End Region ' Déclarations

#Region " Méthodes "

    ''' <summary>
    ''' Stops early with a non-Ok state if the application check fails, so the folder is neither
    ''' emptied nor the parameters saved in that case.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérifier si une appli est déjà lancée ou lance uneexception
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Because Return inside Try skips the closing trace call further down, each early exit
            ' ends the trace itself so start and end calls stay paired.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Vider le dossier cible
            PluginComponent.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))


            'Fermer au besoin des fichiers déjà ouverts et présents dans l'iod
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarder les paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrows unchanged, keeping the original error number and stack, instead of wrapping
            ' it a second time.
            Throw

        Catch ex As Exception

            ' Wraps any other failure, with the original as inner exception, so callers only ever
            ' receive WindowsApplicationException from this phase.
            Dim windowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU3x8813_PreInit_Error
            Trace.TraceError("Error : " & windowsEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw windowsEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only on success; the base result becomes the phase result.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Init checks no ready states, so any failure in copying, opening or the final tasks comes out
    ''' as an exception.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As PluginComponent.FileInfos

        Try

            'Copier le fichier source dans le dossier de travail
            Dim objFolderInfos As New PluginComponent.FolderInfos
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' The destination name read here is read again below to build the path that is opened,
            ' so the open targets the copy, not the source.
            objFileInfos = New PluginComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            PluginComponent.FileSystem.FileCopy(objFolderInfos)

            document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the copy makes it Word's active document, which InitComplete later saves
            ' through ActiveDocument.
            document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)
            ' Runs after the document is open, and stores the parameters that TestComplete's
            ' RestoreParamDocument uses later.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim windowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU3x8813_Init_Error
            Trace.TraceError("Error : " & windowsEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw windowsEx

        Finally

            ' Runs on every path, including the rethrows, and releases the file entry built for
            ' the copy.
            objFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no document open, Word has no active window or active document, so the view
            ' change and save are skipped.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                ' Saves whichever document is active, which is the working copy as long as the
                ' activation in Init still holds.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim windowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU3x8813_InitComplete_Error
            Trace.TraceError("Error : " & windowsEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw windowsEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs the checks as a chain of gates, each starting only after the previous one returned Ok.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


            ' Per the existing comment, a non-Ok result here means the tests were already done, so
            ' it goes back to the caller unchanged.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' On continue les tests uniquement si ceux-ci n'ont pas déjà été fait (donc si pas Ok)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Brings the Word application forward before the document is fetched and checked for
            ' being active.
            My.Component.ApplicationManager.Activate()

            'Récupérer le document pour les tests
            objReadyState = My.Component.PreTest.GetDocument(Me.Resources, document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Stops if the working document could not be got from the path built the same way as
            ' in Init.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' All four named bookmarks are checked in one call, and any non-Ok result ends
            ' PreTest.
            objReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01", "s02", "s03"})
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim windowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU3x8813_PreTest_Error
            Trace.TraceError("Error : " & windowsEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw windowsEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Teardown runs in reverse of setup: document parameters are restored while the working file
    ''' is still open, then the files are closed and the user parameters restored.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers a close of files in the folders; any other non-Ok
                ' state from CommonTasks is returned at once.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Si ready state est "Skip", cela signifie que l'on est sur le poste de rédaction
                    ' On ferme donc les fichiers d'extension mediaplus contenus dans les sous-dossiers du dossier de base mediaplus, autres que ceux contenus dans le dossier cible
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    ' Example: CommonTasks gives None and the close gives Ok, so the method
                    ' returns the None state; if the close gives a non-Ok state, that state is
                    ' returned instead.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Restaurer les paramètres du document.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Fermer le fichier de travail.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermer les éventuels autres fichiers ouverts.
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Of the teardown calls, only CloseOtherFiles, CloseAllFilesInJalralorFolders and
            ' FinalTasks return states that can stop the sequence.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermer les fichiers d'extension mediaplus contenus dans le dossier cible (dossier de base mediaserveur).
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' Uses the same folder arguments as the None branch above, but here it runs after the
            ' parameters have been restored.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' FinalTasks runs last, only after every close step before it returned Ok.
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim windowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU3x8813_TestComplete_Error
            Trace.TraceError("Error : " & windowsEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw windowsEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every gated step returned Ok; the base result is returned.
        Return MyBase.TestComplete

    End Function

#End Region ' Méthodes

End Class
