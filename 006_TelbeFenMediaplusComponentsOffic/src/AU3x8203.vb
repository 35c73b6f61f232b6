' Drives one Word exercise unit through the lifecycle phases inherited from AssignedUnitModel.
' PreInit validates the application, empties the working folder and saves the user's Word
' parameters. Init copies the source file into the working folder and opens it, InitComplete
' records its paragraph count, PreTest runs a chain of checks on the open document, and
' TestComplete restores parameters and closes files. The fields userParameters, document and
' documentManager carry state from one phase to the next, so the phases must run in that order.
' Each phase returns the first non-Ok ready state, wraps unexpected exceptions with a
' phase-specific error number, and calls the base implementation only on success.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Common.ContextManager
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Releases.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.Diagnostics

Partial Friend Class AU3x8203

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase raises when it wraps a
    ''' non-application exception, one value per phase so a logged error shows where it happened.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' 3x8203 - PreInit - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_PreInit_Error = 74521372
        ''' <summary>
        ''' 3x8203 - Init - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_Init_Error = 74521373
        ''' <summary>
        ''' 3x8203 - InitComplete - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_InitComplete_Error = 74521374
        ''' <summary>
        ''' 3x8203 - PreTest - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_PreTest_Error = 74521375

        AU3x8203_Test_Error = 74521376
        ''' <summary>
        ''' 3x8203 - TestComplete - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_TestComplete_Error = 74521377
        ''' <summary>
        ''' 3x8203 - IsNumberparagraphOK - Error
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8203_IsNumberparagraphOKInS01_Error = 74521378
    End Enum

    ''' <summary>
    ''' Saved by PreInit and read back by Init through SaveParamDocument and by TestComplete through
    ''' RestoreParamDocument and RestoreUserParameters; it stays Nothing if PreInit returned early
    ''' or failed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance; InitComplete stores the paragraph count on it and PreTest hands
    ''' it to IsNumberparagraphOK, so it carries state from initialization into the checks.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init when the working copy is opened; InitComplete and the PreTest checks dereference
    ''' it, so they depend on Init having succeeded.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field; the getter casts, so whatever is stored there
    ''' must be a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' When the application is not valid, the validator's state is returned unchanged, and the
    ''' folder and parameters are left untouched.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim result As AssignedUnit.ReadyState

            result = My.Component.PreInit.IsValidApplication(Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If
            ' Vide le répertoire de travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Captured last, after the common tasks, and kept so that TestComplete can restore it.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the appropriate files to the appropriate directories and opens the document
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can release it whatever path the method
        ' takes.
        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos

            myFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            ' Rappatriement du package
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' Only one file is copied: the resource File_SourceName_1 from the source folder,
            ' saved as File_DestinationName_1 in the working folder.
            myFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos)

            ' The path is rebuilt from the same File_DestinationName_1 key used for the copy, and
            ' PreTest builds it the same way, so that key must name the copied file.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes the copy the active document before the initial view and parameter
            ' tasks run against the application.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)
            ' Relies on userParameters having been saved by PreInit.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_Init_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw myException
        Finally
            myFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' The count is taken right after the document is opened, before the user edits it;
            ' this is the value documentManager carries into IsNumberparagraphOK.
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only if every earlier one returned Ok; the first failing state is returned
    ''' and the rest are skipped. For example, if the s01 bookmark is missing, BookmarkExists fails
    ''' and neither paragraph check runs.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim result As AssignedUnit.ReadyState

            result = My.Component.PreTest.CommonTasks(Resources, False)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' The application is brought forward before the document checks, which examine the
            ' document and its view.
            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.IsDocumentActive(Resources, document)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.ViewIncorrect(Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' Both bookmarks must exist before the paragraph checks run, since the last check
            ' looks at s01.
            result = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01"})
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' The class's own check runs last, after the shared paragraph check has passed.
            result = IsNumberparagraphOKInS01(document)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The trace is opened with Trace.WriteLine and Trace.Indent rather than DebutTrace, but it is
    ''' closed with FinTrace like the other phases.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".TestComplete")
        Trace.Indent()

        Try
            Dim result As AssignedUnit.ReadyState

            result = My.Component.TestComplete.CommonTasks(Resources, False)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing the files in the
                ' working folders. If that close fails, its state is returned instead; otherwise
                ' the original None is returned. Any other non-Ok state is returned without
                ' closing anything.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If Not closeResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If


            ' Document parameters are restored while the working file is still open, before it is
            ' closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If closing the other files fails, the phase stops here, before the user parameters
            ' are restored.
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            ' The user-wide parameters saved in PreInit are put back only after the exercise files
            ' are closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This is the same cleanup as in the None branch above, now on the normal path and
            ' followed by the final tasks.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            result = My.Component.TestComplete.FinalTasks(Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8203_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

End Class
