' Runs one Word exercise through the plugin lifecycle. PreInit validates the application, empties
' a folder and saves the user's settings. Init copies one source file into the working folder,
' opens the copy in Word and records document settings. PreTest checks the document, view and
' bookmark; Test scores the copy on its protection type; TestComplete restores settings and closes
' every file left open. The opened document and the saved user parameters are the state the phases
' share, so PreInit must run before Init, and Init before PreTest and Test. Unexpected exceptions
' are wrapped in WindowsApplicationException with the phase's error number, while existing
' WindowsApplicationExceptions are rethrown unchanged.
#Region " Imports "

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.My
Imports WComponent = TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Imports Scripts = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ResourcesBase = TelbeFen.Mediaplus.Client.Plugin.Base.V1

#End Region

#Region " Class "

''' <summary>
''' Exercise unit whose pass rule is the protection type of the opened working copy; all its
''' behaviour lives in the lifecycle overrides of AssignedUnitModel.
''' </summary>
Friend Class AU3x8914
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' One error number per phase, so a logged WindowsApplicationException shows which phase
    ''' failed; each is set only in that phase's generic catch.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8914_PreInit_Error = 74522307
        AU3x8914_Init_Error = 74522308
        AU3x8914_InitComplete_Error = 74522309
        AU3x8914_PreTest_Error = 74522310
        AU3x8914_Test_Error = 74522311
        AU3x8914_TestComplete_Error = 74522312
    End Enum

    ''' <summary>
    ''' Filled in PreInit, then used by Init to record document settings and by TestComplete to
    ''' restore them; it stays Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in Init, checked in PreTest, read in Test and cleared in Test's Finally, so TestComplete
    ''' never touches it.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths; the phases read the source path, working folder and working file from it,
    ''' and PreInit and TestComplete index it with the resources and False to get the folder that is
    ''' emptied and later swept.
    ''' </summary>
    Protected Property Paths() As WComponent.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As WComponent.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methode(s) Public(s) "

#Region " PreInit "

    ''' <summary>
    ''' Stops at the first failed check and returns that ReadyState without calling the base; on
    ''' success it empties the folder, runs common setup and saves the user's settings before
    ''' deferring to MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim Result As AssignedUnit.ReadyState
            Result = My.Component.PreInit.IsValidApplication(Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Result
            End If

            ' TestComplete later sweeps this same folder through
            ' CloseAllFilesInJalralorFolders.
            Scripts.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Must happen before Init, which passes these parameters to SaveParamDocument.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the phase number and logged before being thrown,
            ' so callers only ever see WindowsApplicationException from this phase.
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_PreInit_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw leWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file, opens the copy rather than the source in Word, then prepares the
    ''' view and records document settings; the opened document is kept for PreTest and Test.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim Files As Scripts.FileInfos

        Try

            ' A single source/destination pair is copied from the source folder into the working
            ' folder.
            Dim Folders As New Scripts.FolderInfos With _
                {
                    .SourceFolder = Me.Paths.SourceFilePath,
                    .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
                }

            ' Both names come from resources; the destination name is reused below and in PreTest
            ' to rebuild the working file path, so the keys must stay in step.
            Files = New Scripts.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                Me.Resources.GetStringValue("File_DestinationName_1"))

            Folders.FileInfosList.Add(Files)

            Scripts.FileSystem.FileCopy(Folders)


            ' Ouverture du document Word 
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes the new copy the active Word document before the view and parameter
            ' helpers run.
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)
            ' Relies on userParameters saved in PreInit.
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_Init_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw leWindowsApplicationException

        Finally
            ' Runs on both success and failure, dropping the local FileInfos reference.
            Files = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Does no work of its own; the try block is empty, so it only traces and returns
    ''' MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_InitComplete_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw leWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the checks in order and returns the first non-Ok ReadyState; MyBase.PreTest is reached
    ''' only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim Result As AssignedUnit.ReadyState
            Result = My.Component.PreTest.CommonTasks(Me.Resources, False)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            'On vérifie que le source n'est pas déjà ouvert
            'On vérifie pas si au moins un fichier est déjà ouvert sera fait lors du premier appel à ActiveDocument
            My.Component.ApplicationManager.Activate()

            ' Confirms the document opened in Init is still reachable at the working file path
            ' before its state is inspected.
            Result = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.ViewIncorrect(Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            ' The exercise needs the bookmark e01; without it the test phase is not reached.
            Result = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_PreTest_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw leWindowsApplicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' The outcome goes into result (score and message); the ReadyState returned is Ok whether the
    ''' score is 0 or 100, and only an exception signals a run failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The caller's result is always replaced, so nothing it held before survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Example: a copy protected for filling in forms passes with 100; one left
            ' unprotected, or protected for comments or read-only, gets 0 with the
            ' Html_Response_SRF message. If Init failed and document is Nothing, this line throws
            ' and the exception is wrapped with the Test number.
            If Me.document.ProtectionType <> Microsoft.Office.Interop.Word.WdProtectionType.wdAllowOnlyFormFields Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' The early return still runs the Finally block, so the document reference is
                ' cleared on every path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_Test_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw leWindowsApplicationException

        Finally
            ' Releases the document after scoring; a second Test call without a new Init would
            ' fail on the protection check.
            Me.document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cleans up after the test: restores document and user settings, then closes the working file,
    ''' other files and any remaining files in the folders before the base class finishes.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim Result As AssignedUnit.ReadyState
            Result = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' A None state is treated as a stuck earlier phase; the folders are swept anyway, and
            ' the original Result is returned unless the sweep itself fails.
            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si toujours avec le bug de l'erreur modale sur initComplete (1 CROC vue avec une erreur modale et l'UH affichée ouverte)
                If Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If the sweep fails, its ReadyState is returned in place of the original.
                    Dim found As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)

                    If Not found.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return found
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' Undoes the settings recorded by SaveParamDocument in Init.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'close only files when open (work + 2 others POTENTIELLLEMENT modifiés)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' The result of CloseWorkingFile is not checked; only CloseOtherFiles can stop the
            ' cleanup here.
            Result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' User settings are restored only after the document files are closed.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'on ferme toutes les fenêtres (Cas du lancement d'une application externe [Notepad, Reader, ...])
            'NE DOIT se produire qu'aucun foichier n'est ouvert sinon evènement non traité
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' Reached only when every earlier cleanup step returned Ok; its failure also skips
            ' MyBase.TestComplete.
            Result = My.Component.TestComplete.FinalTasks(Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim leWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            leWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8914_TestComplete_Error
            Trace.TraceError("Error : " + leWindowsApplicationException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw leWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class

#End Region
