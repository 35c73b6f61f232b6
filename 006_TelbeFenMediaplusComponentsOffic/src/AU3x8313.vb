' Runs one Word exercise through the lifecycle phases the base model defines: preparing the
' application, copying and opening a working document, checking it, scoring the user's action and
' then restoring Word. The userParameters field is the shared state that carries saved Word
' settings from PreInit to TestComplete. InitComplete records the research task pane's visibility
' in it and hides the pane, Test reads the pane again, and TestComplete puts it back. The document
' field carries the opened Word document from Init to PreTest. Every phase returns early with a
' non-Ok ReadyState to stop, and reports unexpected errors as a WindowsApplicationException tagged
' with that phase's error number.
#Region " Imports "
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Office
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports WordInterop = Microsoft.Office.Interop.Word
#End Region

''' <summary>
''' Each lifecycle override ends with the base implementation's result, so the base model has the
''' final say on the state returned once every local step has succeeded.
''' </summary>
Friend Class AU3x8313
    Inherits AssignedUnitModel

#Region " Menbers "
    ''' <summary>
    ''' Holds one error number per lifecycle phase. The matching value is put on the ErrorNumber of
    ''' the exception that wraps an unexpected error, so a logged failure shows which phase raised
    ''' it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8313_PreInit_Error = &H4711BF0
        AU3x8313_Init_Error = &H4711BF1
        AU3x8313_InitComplete_Error = &H4711BF2
        AU3x8313_PreTest_Error = &H4711BF3
        AU3x8313_Test_Error = &H4711BF4
        AU3x8313_TestComplete_Error = &H4711BF5
    End Enum

    ''' <summary>
    ''' Created by SaveUserParameters in PreInit and read back in TestComplete. PreInit must
    ''' therefore run before InitComplete, which writes into this object and would fail on Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy and passed to the PreTest checks. Test's Finally clears
    ''' it whatever the outcome, so it only holds a document between Init and the end of Test.
    ''' </summary>
    Private document As WordInterop.Document = Nothing
#End Region

    Public Sub New()
    End Sub

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths. CType throws an InvalidCastException if
    ''' that field holds some other type, and the setter stores a value without checking it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Checks the application first and returns its non-Ok state as it is, without throwing. Only
    ''' after that check passes does it clear the folder, run the shared preparation and save the
    ''' user's Word settings.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim rsTemp As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsTemp
            End If

            ' Empties the folder that Paths gives for these arguments before anything is copied,
            ' so files left by an earlier run cannot be picked up.
            FileSystem.EmptyTheFolder(Me.Paths(Resources, False))

            '
            ' Comportements spécifiques à l'application
            '
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            '
            ' Sauvegarde des paramètres utilisateur
            '
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch jalralorEx As WindowsApplicationException
            ' A WindowsApplicationException has already been wrapped and tagged, so it is rethrown
            ' with Throw, which keeps its stack trace and error number. Only other exceptions are
            ' wrapped by the next handler.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Keeps the original exception as the inner exception and logs the wrapper before
            ' rethrowing it, so both the phase and the root cause reach the trace.
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies one source and destination file pair into the working folder, opens the copy in Word
    ''' and then runs the shared view, parameter and final setup steps.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim sourceAndDestinationFile As FileInfos
        Try
            ' Copie des fichiers nécessaires (en général, le document et la correction)
            ' Ils peuvent être lus si besoin depuis la ressource system.IO.File.ReadAllBytes(FichierCorrection)
            Dim lstFiles As FolderInfos = New FolderInfos() With
                {
                    .SourceFolder = Me.Paths.SourceFilePath,
                    .DestinationFolder = Me.Paths.WorkingFolder(Resources)
                }

            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. PreTest builds the working file path from the same
            ' destination key.
            sourceAndDestinationFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lstFiles.FileInfosList.Add(sourceAndDestinationFile)

            FileSystem.FileCopy(lstFiles)

            ' Opens the copy in the working folder, not the file in the source folder, so the
            ' user's edits never reach the source file.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Makes the opened copy the active document. PreTest later checks, through
            ' IsDocumentActive, that this same document is still active.
            Me.document.Activate()

            '
            ' Comportements spécifiques au document 
            '
            My.Component.Init.ManageInitialView(Paths)      ' Positionnement du document à l'ouverture
            My.Component.Init.SaveParamDocument(userParameters) ' Sauvegarde les paramètres du document

            '
            ' Positionnement de la NavigationBar en queue
            ' 
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw jalralorEx
        Finally
            sourceAndDestinationFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Reads the research pane's visibility before hiding it. If the two lines were swapped, False
    ''' would always be saved, and TestComplete would leave the pane hidden even for a user who had
    ''' it open.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            Me.userParameters.IsTaskPaneResearchVisible = My.Component.ApplicationManager.Application.TaskPanes(WordInterop.WdTaskPanes.wdTaskPaneResearch).Visible
            My.Component.ApplicationManager.Application.TaskPanes(WordInterop.WdTaskPanes.wdTaskPaneResearch).Visible = False

        Catch jalralorEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of checks in a fixed order: the shared tasks, then the document, then whether
    ''' it is active, then the view, then the bookmark. The first non-Ok state is returned, and the
    ''' checks after it are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim rsTemp As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            ' Activates the Word application before the document checks that follow.
            My.Component.ApplicationManager.Activate()

            '
            ' Vérification des conditions du document
            '
            rsTemp = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            rsTemp = My.Component.PreTest.IsDocumentActive(Resources, document)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            '
            ' Vérification des conditions de l'application
            '
            rsTemp = My.Component.PreTest.ViewIncorrect(Resources)

            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            '
            ' Vérification des conditions de l'application
            '

            '
            ' 1.1 : signet dans le document de travail
            rsTemp = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' Stops the test if the bookmark e01 is missing from the working document.
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores only the research task pane. InitComplete hid it, so a visible pane means the user
    ''' opened it, and that gives 100 with the well-done message. A hidden pane gives 0 with the
    ''' Html_Response_SRF message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The result is created before the Try, so the caller's ByRef argument already holds a
        ' fresh Result even if a check below throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' si le volet de recherche est invisible
            If My.Component.ApplicationManager.Application.TaskPanes(WordInterop.WdTaskPanes.wdTaskPaneResearch).Visible = False Then
                ' A hidden pane is a wrong answer, not an error: Test still returns an Ok state,
                ' and the caller reads the outcome from Score and Message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' bonne réponse
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw jalralorEx
        Finally
            ' Runs on every exit, including the early return for a hidden pane, so the document
            ' reference is always released at the end of Test.
            Me.document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the document and Word settings and the pane, closes the working file and any other
    ''' files, deletes the working folders and runs the final tasks. Any step that returns a non-Ok
    ''' state ends the phase with that state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim rsTemp As ReadyState
            rsTemp = My.Component.TestComplete.CommonTasks(Resources, False)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                ' A None state from the shared tasks counts as recoverable. The working folders
                ' are still cleaned, and if that cleanup fails its state is returned instead of
                ' the original one. In every case the method then stops, so none of the restore
                ' steps below run.
                If rsTemp.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Lorsque l'erreur est recouvrable (par exemple, aucun document actif), il est possible de poursuivre.
                    Dim resultOfRecoveryFunction As ReadyState
                    resultOfRecoveryFunction = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)
                    If Not (resultOfRecoveryFunction.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return resultOfRecoveryFunction
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsTemp
            End If

            '
            ' Comportements spécifiques au document
            '
            ' Restaure les paramétres du document
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Puts the pane back to the visibility saved in InitComplete. For example, a user who
            ' had the pane open before the exercise gets it open again whatever was done during
            ' the test.
            My.Component.ApplicationManager.Application.TaskPanes(WordInterop.WdTaskPanes.wdTaskPaneResearch).Visible = Me.userParameters.IsTaskPaneResearchVisible

            ' ferme le fichier traité
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ferme tous les autre fichiers
            rsTemp = My.Component.TestComplete.CloseOtherFiles(Resources)

            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsTemp
            End If

            ' Restaure les paramètres utilisateur Word d'origine
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Supprime le dossier de travail
            rsTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)

            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsTemp
            End If

            rsTemp = My.Component.TestComplete.FinalTasks(Resources)
            If Not (rsTemp.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rsTemp
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8313_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
