' Grades a Word exercise through the assigned-unit lifecycle. PreInit validates the application
' and saves the user's parameters, Init copies the exercise file into the working folder and opens
' it, and InitComplete records the newest revision date already in that copy. PreTest runs a chain
' of checks that stops at the first non-Ok state, and Test compares revisions, bookmarks and text
' against that date and resource strings to pick a score and message. TestComplete restores the
' saved parameters and closes files. The fields document, userParameters and lastDateRevision
' carry state between phases, so the phases must run in this order.
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports WordInterop = Microsoft.Office.Interop.Word

Partial Friend Class AU3x8905
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, set on the WindowsApplicationException that wraps any other
    ''' exception caught in that phase, so a logged failure identifies its phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8905_PreInit_Error = 74522241
        AU3x8905_Init_Error = 74522242
        AU3x8905_InitComplete_Error = 74522243
        AU3x8905_PreTest_Error = 74522244
        AU3x8905_Test_Error = 74522245
        AU3x8905_TestComplete_Error = 74522246
        AU3x8905_IsRevisionMarieOk_Error = 74522247
    End Enum

    ''' <summary>
    ''' Filled by PreInit and consumed by Init (SaveParamDocument) and TestComplete (both restores);
    ''' it stays Nothing if PreInit returns early.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Opened in Init, passed to PreTest's GetDocument, read by Test and reset to Nothing in Test's
    ''' Finally, so a later Test depends on PreTest supplying the document again.
    ''' </summary>
    Private document As WordInterop.Document = Nothing

    ''' <summary>
    ''' Starts at the default Date value and keeps it when the opened copy has no revisions; Test
    ''' counts a revision dated at or before it as already present in the exercise file.
    ''' </summary>
    Private lastDateRevision As Date


    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths as the component's Paths type; Init, PreTest and TestComplete resolve the
    ''' working folder and working file through it.
    ''' </summary>
    Protected Overloads Property Paths As Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the application first and returns its state unchanged if not Ok, skipping the folder
    ''' cleanup and the parameter save.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim readystat As ReadyState
        Try
            readystat = My.Component.PreInit.IsValidApplication(Resources)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readystat
            End If

            ' Clears the folder given by Paths(Resources) before anything is copied, so files from
            ' an earlier run cannot be picked up.
            FileSystem.EmptyTheFolder(Paths(Resources))

            Dim ProcessName As String = Resources.ApplicationProcessName
            Dim rm As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager = Resources
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(ProcessName, rm, AU101)

            ' Captures the user's settings before Init changes the view, so TestComplete can put
            ' them back.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already wrapped are passed on untouched, keeping their own error number;
            ' only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_PreInit_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WinException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base implementation supplies the final state only after every step above has
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim FileInfo As FileInfos
        Try
            ' The same File_DestinationName_1 key names the copied file here, in the Open call
            ' below and in PreTest, so all three refer to one working file.
            Dim copyInfos As FolderInfos = New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            FileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            copyInfos.FileInfosList.Add(FileInfo)

            FileSystem.FileCopy(copyInfos)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating matters because InitComplete reads ActiveDocument rather than the
            ' document field.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_Init_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw WinException
        Finally
            ' Runs on success and failure alike; the open document stays referenced by the field.
            FileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Takes the maximum revision date of the active document. For example, dates of 10:00, 10:05
    ''' and 09:50 leave lastDateRevision at 10:05.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            For Each rev As WordInterop.Revision In My.Component.ApplicationManager.Application.ActiveDocument.Revisions()
                If rev.Date > Me.lastDateRevision Then
                    Me.lastDateRevision = rev.Date
                End If
            Next

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_InitComplete_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WinException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns its state immediately when not Ok, so later checks run only after every
    ''' earlier one has passed, and the base PreTest is reached only if all pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim readystat As ReadyState
        Try
            readystat = My.Component.PreTest.CommonTasks(Resources, False)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readystat
            End If

            ' Word is brought forward before the document is looked up and its activity and view
            ' are checked.
            My.Component.ApplicationManager.Activate()

            readystat = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readystat
            End If

            readystat = My.Component.PreTest.IsDocumentActive(Resources, document)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readystat
            End If

            readystat = My.Component.PreTest.ViewIncorrect(Resources)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readystat
            End If

            ' The working file must still contain the bookmark e01 before grading is allowed.
            readystat = My.Component.PreTest.BookmarkExists(Resources, document, "e01")
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readystat
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_PreTest_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw WinException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Checks run from worst to best grade and the first match returns with score 0; only a
    ''' document passing every check gets 100. Each early Return still runs Finally, so document is
    ''' cleared on every path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim erreurW As Boolean = False
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Result
        Try

            ' Leaves erreurW True only if there is at least one revision and every revision is
            ' dated at or before lastDateRevision; the first newer revision sets it False and
            ' stops. With no revisions the loop does not run and erreurW stays False.
            For i As Integer = 1 To document.Revisions.Count
                If document.Revisions(i).Date <= Me.lastDateRevision Then
                    erreurW = True
                Else
                    erreurW = False
                    Exit For
                End If
            Next

            'SRF
            If document.Revisions.Count = 7 And erreurW = True Then
                ' Exactly seven revisions, all older than or equal to the recorded date, means
                ' none was added since InitComplete.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Html_Response D
            If document.Revisions.Count <> 0 And erreurW = False Then
                ' With at least one revision, erreurW False means the loop met a revision newer
                ' than lastDateRevision. A document with seven old and one new revision ends here,
                ' while zero revisions passes on.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If document.Bookmarks.Exists("s01") = False Or document.Bookmarks.Exists("s02") = False Or document.Bookmarks.Exists("s03") = False Then
                ' All three bookmarks s01, s02 and s03 are required; if any one is missing the
                ' result is also D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Html_Response C
            If erreurW = True Then
                ' Resets the flag so the next loop alone decides the C grade.
                erreurW = False
            End If
            ' Looks for a revision strictly older than lastDateRevision whose author equals the
            ' Var_RevisionOwner2 resource; one such revision is enough to give C.
            For i As Integer = 1 To document.Revisions.Count
                If document.Revisions(i).Date < Me.lastDateRevision And document.Revisions(i).Author = Resources.GetStringValue("Var_RevisionOwner2") Then
                    erreurW = True
                    Exit For
                End If
            Next

            ' OrElse skips erreurW when IsRevisionMarieOk already returns False; either condition
            ' gives C.
            If IsRevisionMarieOk(Me.document) = False OrElse erreurW = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Html_Response B
            If document.Range.Text.IndexOf(Resources.GetStringValue("Var_Correction1")) <> -1 Or document.Range.Text.IndexOf(Resources.GetStringValue("Var_Correction2")) <> -1 Then
                ' The whole document text is searched, so either correction string anywhere in it
                ' gives B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Html_Response A
            result.Score = 100
            ' Reached only when no earlier check returned.
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_Test_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw WinException
        Finally
            ' Clears the field on every exit, including the early Returns and rethrows above.
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the session in order: restore document parameters, close the working file, close
    ''' other files, restore user parameters, close files in the folders, then final tasks. Each
    ''' step that returns a state stops the sequence when not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim readystat As ReadyState
        Try
            readystat = My.Component.TestComplete.CommonTasks(Resources, False)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing files in the folders; a
                ' failure there takes precedence over the CommonTasks state.
                If readystat.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeAllFilResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
                    If (closeAllFilResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeAllFilResult
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystat
            End If

            ' Uses the userParameters saved in PreInit, so this relies on PreInit having
            ' completed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Closes the working file opened in Init; the 1 matches the _1 suffix of its resource
            ' keys.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            readystat = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystat
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Closes files left in the working folder and the PreInit folder after the user
            ' parameters are restored.
            readystat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
            If (readystat.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystat
            End If

            'final tasks
            readystat = My.Component.TestComplete.FinalTasks(Resources)
            ' Any non-Ok state from the final tasks is returned instead of the base TestComplete
            ' result.
            If readystat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystat
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WinException.ErrorNumber = enuExceptionNumber.AU3x8905_TestComplete_Error
            Trace.TraceError("Error : " & WinException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WinException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
