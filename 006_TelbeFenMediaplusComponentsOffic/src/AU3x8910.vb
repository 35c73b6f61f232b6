' Runs one graded Word exercise through the plugin lifecycle phases inherited from
' AssignedUnitModel. PreInit checks the application, empties the working folder and saves the
' user's settings. Init copies the source file into the working folder and opens the copy in Word,
' and InitComplete hides the Signatures command bar. PreTest checks the open document before Test
' scores it, and TestComplete restores the saved settings and closes the files. The phases share
' the fields userParameters, document and isVisibleSignaturePane, so PreInit must run before Init,
' Init before PreTest and Test, and InitComplete before TestComplete.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Plugin = TelbeFen.Mediaplus.Client.Plugin
Imports EeticPluginBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports EeticPluginInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component

Imports TelbeFen.Common.Exceptions

Imports Word = Microsoft.Office.Interop.Word
Imports Office = Microsoft.Office.Core


Friend Class AU3x8910
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Casts the base field pioPaths to Component.Paths on each read. DirectCast throws if pioPaths
    ''' holds another type, and the setter stores the value without checking it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Code exceptions
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch sets one of these consecutive numbers as the ErrorNumber, so
        ''' a logged error shows which phase failed.
        ''' </summary>
        AU3x8910_PreInit_Error = 74522275
        AU3x8910_Init_Error = 74522276
        AU3x8910_InitComplete_Error = 74522277
        AU3x8910_PreTest_Error = 74522278
        AU3x8910_Test_Error = 74522279
        AU3x8910_TestComplete_Error = 74522280
    End Enum

    ''' <summary>
    ''' First phase. If IsValidApplication returns a state other than Ok, that state is returned
    ''' before anything is emptied or saved. Otherwise the method empties the working folder, runs
    ''' the common tasks and captures userParameters, which Init and TestComplete later use. On
    ''' success it returns the base class's PreInit state.
    ''' </summary>
    Public Overrides Function PreInit() As EeticPluginBase.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        Dim enuReadyState As EeticPluginBase.AssignedUnit.ReadyState

        Try
            ' Common Pre-initialiation tasks
            enuReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            ' Vider le dossier de travail
            EeticPluginBase.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' This must succeed before Init runs, because Init and TestComplete both pass
            ' userParameters on.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Builds a FolderInfos with exactly one source and destination pair, copies the file, then
    ''' opens the copied file in Word and keeps it in document. The view, document parameters and
    ''' final tasks are then handled by the shared Init helpers.
    ''' </summary>
    Public Overrides Function Init() As EeticPluginBase.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Dim srceAndDestInfos As EeticPluginBase.Component.FileInfos

        Try
            ' Common Initialisation Tasks
            ' Copier les fichiers de l'application vers le dossier de travail
            Dim folderInfos As New EeticPluginBase.Component.FolderInfos
            With folderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With
            ' The File_DestinationName_1 resource names the copied file. Open below and
            ' PreTest.GetDocument use the same name, so all three resolve to the same working
            ' path.
            srceAndDestInfos = New EeticPluginBase.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                                                       Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(srceAndDestInfos)
            EeticPluginBase.Component.FileSystem.FileCopy(folderInfos)

            'Open working file in application
            Me.document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.
                    GetStringValue("File_DestinationName_1")))
            ' The opened document is activated before the initial view is managed, which keeps the
            ' later steps working on this document.
            document.Activate()

            ' Manage initial view
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Save word user params
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on success and on failure, so the local pair is cleared either way.
            srceAndDestInfos = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ' Déclaration des variables
    ' Travailler sur des instances et ne pas leurs affecter de valeur.
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in Init, passed to PreTest's document checks and read by Test. Test's Finally sets it
    ''' back to Nothing, so Test needs it filled again by an earlier phase before each call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ''' <summary>
    ''' Holds the Signatures command bar visibility from before the exercise. InitComplete captures
    ''' it and TestComplete writes it back.
    ''' </summary>
    Private isVisibleSignaturePane As Boolean

    ''' <summary>
    ''' Saves whether the Signatures command bar is visible and hides it if it is. The value is kept
    ''' so that TestComplete can put it back. The error message repeats the initialization wording,
    ''' but the error number identifies this phase.
    ''' </summary>
    Public Overrides Function InitComplete() As EeticPluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Try
            'Save State of Signature Pane 
            isVisibleSignaturePane = ApplicationManager.Application.CommandBars("Signatures").Visible
            If isVisibleSignaturePane Then
                ApplicationManager.Application.CommandBars("Signatures").Visible = False
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Private panelSignaturesName As String = String.Empty

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok. The order is:
    ''' common tasks, activating the application, getting the document at the working path, checking
    ''' it is active, checking the view, then checking bookmarks. A check only runs when every
    ''' earlier one returned Ok.
    ''' </summary>
    Public Overrides Function PreTest() As EeticPluginBase.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Dim enuReadyState As EeticPluginBase.AssignedUnit.ReadyState

        Try

            ' Common Pre-test tasks
            enuReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Activer application
            ApplicationManager.Activate()

            'Get Active Document
            enuReadyState = My.Component.PreTest.GetDocument(Me.Resources, Me.document,
                                                    Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Verify that Document is Active
            enuReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


            'Verify that the Bookmarks exist
            enuReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document,
                                                    New String() {"e01"})
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw wae
        End Try


        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Always replaces result with a new Result before checking anything. A document that is not
    ''' Final scores 0 with Html_Response_A. A Final document with any signature scores 0 with
    ''' Html_Response_SRF. Only a Final document with zero signatures scores 100 with HtmlWellDone.
    ''' For example, Final = True and Signatures.Count = 1 gives score 0 and Html_Response_SRF.
    ''' Every scored case returns Ok, so the grade is reported in result, not in the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As EeticPluginInterfaces.AssignedUnit.Result) _
            As EeticPluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")

        result = New EeticPluginInterfaces.AssignedUnit.Result

        Try

            If Not Me.document.Final Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New EeticPluginBase.AssignedUnit.ReadyState(EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Me.document.Signatures.Count <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New EeticPluginBase.AssignedUnit.ReadyState(EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Runs on each path, including the early returns above, so document is always Nothing
            ' after Test.
            Me.document = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New EeticPluginBase.AssignedUnit.ReadyState(EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores and closes in order: document parameters, Signatures bar visibility, the working
    ''' file, other files, user parameters, any remaining files in the folders, then the final
    ''' tasks. Any step returning a state other than Ok returns at once, so the restoration steps
    ''' after it are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As EeticPluginBase.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Dim enuReadyState As EeticPluginBase.AssignedUnit.ReadyState

        Try

            ' Common TestComplete Tasks
            enuReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, the method still tries to close all files in
                ' the folders. It returns that close attempt's state only if it is not Ok, and
                ' otherwise returns the original None.
                If enuReadyState.ReadyState = EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuReadyStateCloseAllFile As EeticPluginBase.AssignedUnit.ReadyState

                    enuReadyStateCloseAllFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If enuReadyStateCloseAllFile.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return enuReadyStateCloseAllFile
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Reset View, RSID, FileOptions to original state
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Uses the value InitComplete saved. If InitComplete never ran, the field keeps its
            ' default of False and the bar stays hidden.
            ApplicationManager.Application.CommandBars("Signatures").Visible = isVisibleSignaturePane

            ' Toutes les fenêtres de classe Wordnn
            ' Gestion du cas ou l'on fait un enregistrer avec nom, ainsi on ferme le fichier de travail 
            'et soit on rouvre le fichier modèle en mode sans échec soit on ouvre celui qui a été enregistrer avec un nom.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer le fichier source
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Runs after the working and other files are closed, using the settings PreInit
            ' captured.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Remove any WordNN instance left
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Common final tasks
            enuReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If enuReadyState.ReadyState <> EeticPluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8910_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
