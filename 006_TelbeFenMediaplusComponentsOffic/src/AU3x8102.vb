' Runs a Word exercise through the plugin's lifecycle phases, from setup to cleanup. PreInit
' checks the Office environment, empties the exercise folder and saves the user's settings. Init
' copies the source file into the working folder, then opens and activates that copy. InitComplete
' hides the ruler, Test scores whether the learner has shown it again, and TestComplete restores
' settings and removes the exercise files. The userParameters field carries the saved settings
' from PreInit into Init and TestComplete. Each phase traces its start and end, rethrows a
' WindowsApplicationException unchanged, and wraps any other exception with its own phase number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word

''' -------------------------------------------------------------------------------
''' <summary>
''' Apprenez à afficher et masquer la règle
''' </summary>
''' -------------------------------------------------------------------------------
Class AU3x8102
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One number per phase, set on the wrapped exception so that a logged failure shows which
    ''' phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8102_PreInit_Error = 74521226
        AU3x8102_Init_Error = 74521227
        AU3x8102_InitComplete_Error = 74521229
        AU3x8102_PreTest_Error = 74521230
        AU3x8102_Test_Error = 74521231
        AU3x8102_TestComplete_Error = 74521232
    End Enum

    ''' <summary>
    ''' Filled only by PreInit and passed back to the helpers in Init and TestComplete, so PreInit
    ''' must run first or those calls receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Init assigns the opened working copy here before activating it.
    ''' </summary>
    Private document As Document = Nothing

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Because this property uses Shadows, a caller typed as AssignedUnitModel still reaches the
    ''' base Paths member; this one reads and writes the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Standard tasks - please, do not remove these lines
            'Vérification de l'environnement Office
            Dim status = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok is returned as is, so the folder cleanup and the settings
            ' backup below are skipped.
            If status.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return status
            End If
            'Suppression des fichiers de travail de l'exercice
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))
            'Tâches communes pour tous les exercices Office (fermer document, fermer quick access toolbar, stopper le spellcheck, etc...)
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            'Sauvegarde du ou des fichiers de paramétrage modifiés par l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' An exception that is already wrapped passes through unchanged, which keeps the error
            ' number its origin set.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's number, logged as an error, and then
            ' thrown.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_PreInit_Error
            Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit result is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As FileInfos
        Try
            'Copy Jalralor sources files to jalralor working folder
            Dim oFolderInfos As New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The same File_DestinationName_1 resource names both the copied file and the path
            ' opened below, so the two always refer to the same file.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            ' Opens the copy in the working folder rather than the file in the source folder.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()
            My.Component.Init.ManageInitialView(Me.Paths)
            ' Receives the settings that PreInit saved, which is one reason PreInit must have run
            ' first.
            My.Component.Init.SaveParamDocument(userParameters)
            'Standard tasks - please, do not remove these lines
            'Copy Template jalralor file
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_Init_Error
            Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw waex
        Finally
            ' Runs in Finally, so the reference is dropped whether the copy and open succeeded or
            ' threw.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Sets DisplayRulers to False in the active pane of each open document, not only the
            ' working copy, so Test starts from a hidden ruler whichever document is active.
            For Each oDocument As Document In My.Component.ApplicationManager.Application.Documents
                oDocument.ActiveWindow.ActivePane.DisplayRulers = False
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_InitComplete_Error
            Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw waex
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' Reached only after the ruler was hidden in every open document without an exception.
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim eTask As ReadyState
            '2. Standard tasks - please, do not remove this lines
            'Check Application is On
            eTask = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return eTask
            End If
            'Activate Application
            My.Component.ApplicationManager.Activate()
            'View incorrect
            eTask = My.Component.PreTest.ViewIncorrect(Me.Resources)
            ' A non-Ok state from the view check goes back to the caller instead of reaching the
            ' base PreTest.
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return eTask
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_PreTest_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' Assigned before anything else, so through ByRef the caller already holds a Result even
        ' if a later step throws.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' OrElse short-circuits, so with zero documents ActiveDocument is never read. For
            ' example, one open document with its ruler still hidden takes this branch and scores
            ' 0, while a visible ruler skips it and scores 100.
            If My.Component.ApplicationManager.Application.Documents.Count = 0 OrElse _
                Not My.Component.ApplicationManager.Application.ActiveDocument.ActiveWindow.ActivePane.DisplayRulers Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' A wrong answer still returns Ok, because the pass or fail outcome travels only
                ' in result.Score and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_Test_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw waex
        End Try
        ' Traced with "Ok" to tell a passed test apart from the SRF branch in the trace.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim eTask As ReadyState
            'Standard tasks - please, do not remove these lines
            'Check Application is On
            eTask = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' When the check is not Ok, only the None state triggers removal of the exercise files
            ' before returning; any other state is returned without cleanup.
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Close the document if application is Off
                If eTask.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim taskTmp As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
                    If taskTmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        ' A cleanup failure is returned in place of the original state from the
                        ' check.
                        Return taskTmp
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTask
            End If
            ' Document settings are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'Close other files and quit if close is cancelled
            eTask = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Each check that follows can end the phase early; later steps such as restoring user
            ' settings and removing files then do not run.
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTask
            End If
            'Restore User Parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            'Suppression des Fichiers de l'exercice
            eTask = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTask
            End If
            'Standard tasks - please, do not remove these lines
            'Final tasks for all exercise
            eTask = My.Component.TestComplete.FinalTasks(Me.Resources)
            If eTask.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTask
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8102_TestComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete result is returned only when every cleanup step reported Ok.
        Return MyBase.TestComplete()
    End Function
End Class
