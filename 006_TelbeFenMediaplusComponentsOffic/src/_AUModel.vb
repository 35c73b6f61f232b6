' Drives one Word exercise through the lifecycle hooks that AssignedUnitModel defines. PreInit
' empties a folder and saves the user's Word settings, Init copies the source file into the
' working folder and opens it in Word, PreTest runs a chain of readiness checks, Test scores the
' attempt, and TestComplete restores settings and closes files. auUserParameters is filled in
' PreInit and read again in Init and TestComplete, so PreInit must run first. Each hook wraps any
' exception other than WindowsApplicationException in one with a French message, traces it and
' rethrows it.
#Region " Imports "

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports System.IO

#End Region

Friend Class _AUModel
    Inherits AssignedUnitModel

#Region " Variables "

    ''' <summary>
    ''' Snapshot of the user's Word settings taken by SaveUserParameters in PreInit; it stays
    ''' Nothing until then and is later passed to SaveParamDocument, RestoreParamDocument and
    ''' RestoreUserParameters.
    ''' </summary>
    Private auUserParameters As UserParameters
    ''' <summary>
    ''' Created with the model and handed to the paragraph-count check in PreTest; no other method
    ''' here reads it.
    ''' </summary>
    Private auDocumentManager As DocumentManager = New DocumentManager()

#End Region

#Region " Properties "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Guid of the component 
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Object which contains all the paths used by the component
    ''' </summary>
    ''' <remarks> Paths is defined as Paths</remarks>
    ''' ----------------------------------------------------------------------------
    Protected Property Paths As Component.Paths
        Set(value As Component.Paths)
            ' Plain accessor over pioPaths; every hook reads its folders and files through it, so
            ' it must be set before PreInit runs.
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region " Overridable hook methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU and empty folders at pre-initialization
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' Emptying comes first, before CommonTasks runs and before the user parameters are saved.
        Try
            '[Cleaning Folders]
            BaseComponent.FileSystem.EmptyTheFolder(Paths(Resources, False))


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            ' This is the only assignment of auUserParameters; if an earlier line throws, it stays
            ' Nothing for the later hooks.
            auUserParameters = My.Component.PreInit.SaveUserParameters(Resources)
            '[END Custom_preinit_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Already the component's own exception type, so it is rethrown unchanged with its
            ' original stack after the trace is closed.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the original as its inner
            ' exception, written to the trace error log, then thrown.
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw wApplicationException
        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when no exception escaped; the base class decides the ReadyState that is
        ' returned.
        Return MyBase.PreInit
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU and open the document editor.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it whether or not the copy
        ' succeeds.
        Dim FileInfos As FileInfos

        Try
            '[Start Custom_init_code]
            'Copy the source file into the working folder
            Dim FolderInfos As New FolderInfos() _
             With {.SourceFolder = Paths.SourceFilePath, _
                   .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' Source and destination names both come from resources; the same
            ' File_DestinationName_1 key is used later to open the copy and, in PreTest, to locate
            ' it again.
            FileInfos = New FileInfos( _
             Resources.GetStringValue("File_SourceName_1"), _
             Resources.GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(FileInfos)

            ' The copy must finish before Word opens the destination file in the next statement.
            BaseComponent.FileSystem.FileCopy(FolderInfos)

            'Open the document into Word
            My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))).Activate()

            ' Runs after the document is opened and activated; SaveParamDocument then receives the
            ' snapshot from PreInit, and FinalTasks runs last.
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(auUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

            '[END Custom_init_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw wApplicationException

        Finally
            ' Only drops the local reference; it does not undo the copy.
            FileInfos = Nothing

        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU at complete initialization
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            '[Start Custom_initcomplete_code]

            '[END Custom_initcomplete_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw wApplicationException
        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU at pre-test.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim wdocWorkIngDocument As Microsoft.Office.Interop.Word.Document = Nothing

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            '[Start Custom_pretest_code]
            Dim State As ReadyState
            ' Each check below returns early with the first non-Ok state, so later checks run only
            ' when every earlier one passed; for example, if GetDocument fails, IsDocumentActive
            ' is never called.
            State = My.Component.PreTest.CommonTasks(Resources, False)
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' Word is brought forward before the working document is looked up.
            My.Component.ApplicationManager.Activate()
            ' wdocWorkIngDocument starts as Nothing and is handed to GetDocument, with the same
            ' working file path that Init opened, before the later checks use it.
            State = My.Component.PreTest.GetDocument(Resources, wdocWorkIngDocument, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsDocumentActive(Resources, wdocWorkIngDocument)
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            ' Uses the auDocumentManager created with the model.
            State = My.Component.PreTest.IsNumberparagraphOK(Resources, wdocWorkIngDocument, auDocumentManager)
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            Dim Bookmarks As String()
            ' A single required bookmark name; any name added to this array is also checked for
            ' existence.
            Bookmarks = {"e01"}
            State = My.Component.PreTest.BookmarkExists(Resources, wdocWorkIngDocument, Bookmarks)
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            '[END Custom_pretest_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw wApplicationException

        Finally
            ' Releases the local reference on every exit, including the early returns above.
            wdocWorkIngDocument = Nothing

        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' All checks passed, so the base implementation supplies the final state.
        Return MyBase.PreTest
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU at test.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnitInterfaces.Result) As AssignedUnit.ReadyState

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A fresh Result replaces whatever the caller passed in, before anything can fail.
        result = New AssignedUnitInterfaces.Result()
        ' Read before the Try, so an exception from ActiveDocument leaves the method without the
        ' wrapping below.
        Dim document As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument


        Try
            ' Every attempt that reaches this point gets the full score and the success message;
            ' no document content is inspected.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
            '[Start Custom_test_code]

            '[END Custom_test_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw wApplicationException

        Finally

        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Returns Ok directly rather than the state from the base implementation.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Called to initialize the AU at complete test.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        '' Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim State As ReadyState
            ' Any non-Ok state ends the hook early; only the None state also closes the files in
            ' the working folder and in the folder from Paths before returning.
            State = My.Component.TestComplete.CommonTasks(Resources, False)

            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The test is not OK, close the files and don't send a result
                    Dim CloseState As ReadyState
                    ' If closing fails, its state is returned instead of the None state.
                    CloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If CloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '' Log
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CloseState
                    End If
                End If
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            '[Start Custom_testcomplete_code]
            My.Component.TestComplete.RestoreParamDocument(auUserParameters)

            ' No ReadyState is taken from this call, so it cannot end the hook early.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            ' User settings are restored only after the other files closed with an Ok state; a
            ' non-Ok state from CloseOtherFiles returns before this line and leaves them
            ' unrestored.
            My.Component.TestComplete.RestoreUserParameters(auUserParameters)

            ' A final close of files in both folders, the same call made on the None path above.
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '' Log
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If
            '[END Custom_testcomplete_code]

        Catch ex As Exceptions.WindowsApplicationException
            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wApplicationException As Exceptions.WindowsApplicationException
            wApplicationException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & wApplicationException.ToString())

            '' Log
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw wApplicationException
        End Try

        '' Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every close returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
