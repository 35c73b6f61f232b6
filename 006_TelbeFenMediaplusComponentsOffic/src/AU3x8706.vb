' Drives a Word 2016 mail-merge exercise through its lifecycle: it prepares the files, grades the
' learner's document and then restores the environment. PreInit validates the application, empties
' a folder and captures the user parameters into userParameters. Init copies two resource-named
' files into the working folder, opens the first one into the document field and writes the saved
' parameters into Word. PreTest re-checks the application state and bookmark "e01". Test grades
' the mail merge with IsMergeCorrect and further MailMerge checks, then clears document.
' TestComplete restores the parameters and closes the files, so PreInit must run before Init and
' TestComplete for userParameters to be set.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports En = TelbeFen
Imports Word = Microsoft.Office.Interop.Word

Friend Class AU3x8706
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Each value is the ErrorNumber given to a generic exception wrapped in the matching method,
    ''' so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8706_PreInit_Error = 74521945
        AU3x8706_Init_Error = 74521946
        AU3x8706_InitComplete_Error = 74521947
        AU3x8706_PreTest_Error = 74521948
        AU3x8706_Test_Error = 74521949
        AU3x8706_TestComplete_Error = 74521950
        AU3x8706_IsMergeCorrect_Error = 74521951
    End Enum

    ''' <summary>
    ''' Filled by PreInit and read by Init (SaveParamDocument) and TestComplete
    ''' (RestoreParamDocument, RestoreUserParameters); it stays Nothing if PreInit returns early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working file, handed to the PreTest checks and read by Test; Test's
    ''' Finally sets it back to Nothing on every exit.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base pioPaths; under Option Strict the CType cast is required and fails
    ''' if the base holds a different Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As En.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(MyBase.pioPaths, En.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As En.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


#End Region

#Region "Overriden Methods"

    ''' <summary>
    ''' Returns the first non-Ok state from the validation before any file is touched; otherwise
    ''' prepares the folder and parameters and then defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            Dim ready As Base.AssignedUnit.ReadyState
            'Validate Resources
            ready = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' An early return here skips the folder emptying and leaves userParameters as Nothing.
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ready
            End If

            ' Clears the folder returned by Paths(Resources, False) before setup; TestComplete
            ' later passes the same folder to CloseAllFilesInJalralorFolders.
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_PreInit_Error)

            Trace.TraceError(("Error : " & myEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw myEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the two resource-named file pairs from the source folder into the working folder,
    ''' then opens the copy named File_DestinationName_1 as the learner's main document.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim fileInfos As Base.Component.FileInfos
        Try
            Dim folderInfos As New Base.Component.FolderInfos With
            {
                  .SourceFolder = Paths.SourceFilePath,
                  .DestinationFolder = Paths.WorkingFolder(Resources)
            }

            'file1
            fileInfos = New Base.Component.FileInfos(
               Resources.GetStringValue("File_SourceName_1"),
               Resources.GetStringValue("File_DestinationName_1")
               )

            ' File 1 becomes the main document; file 2 is added next and is the data source whose
            ' working-folder path Test expects the merge to use.
            folderInfos.FileInfosList.Add(fileInfos)

            'file2
            fileInfos = New Base.Component.FileInfos(
               Resources.GetStringValue("File_SourceName_2"),
               Resources.GetStringValue("File_DestinationName_2")
               )

            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before Documents.Open, because the opened path points into the
            ' working folder.
            Base.Component.FileSystem.FileCopy(folderInfos)

            'Open the document
            document = [My].Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this document Word's ActiveDocument, which InitComplete works on.
            document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            'Save the user parameters in the document. Avoid IE Popup
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_Init_Error)

            Trace.TraceError(("Error : " & myEx.ToString))

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw myEx

        Finally
            ' Releases the local FileInfos reference whether or not Init failed.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Updates every field in the active document's main content and saves it, so the working file
    ''' on disk matches what the learner sees.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' Word's ActiveDocument raises an error when no document is open, so the count is
            ' checked first; with zero documents nothing is updated or saved.
            If [My].Component.ApplicationManager.Application.Documents.Count > 0 Then
                [My].Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                [My].Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_InitComplete_Error)

            Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw myEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok state; only when all pass does it defer
    ''' to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim ready As Base.AssignedUnit.ReadyState

            ready = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            'Activates tested application
            [My].Component.ApplicationManager.Activate()

            ' Resolves the learner's document from the document field and the expected
            ' working-file path before the activity and view checks run.
            ready = My.Component.PreTest.GetDocument(
                Me.Resources,
                document,
                Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")),
                Me.Paths
                )
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ' Requires bookmark "e01", the same bookmark IsMergeCorrect checks during grading.
            ready = My.Component.PreTest.BookmarkExists(
                Me.Resources,
                document,
                New String() {
                    "e01"
                }
                )
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_PreTest_Error)

            Trace.TraceError(("Error : " & myEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw myEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The grade goes into result, not into the returned state: each failed check sets Score 0 and
    ''' a message and still returns Ok. The checks run in order: IsMergeCorrect, attached data
    ''' source, data source path, then main document type; the first failure decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        result = New Interfaces.AssignedUnit.Result()

        Try

            ' Fails with Html_Response_SRF when the name, the bookmark or the merge state is
            ' rejected by IsMergeCorrect.
            If Not IsMergeCorrect(document) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Main-document-only means no data source is attached; IsMergeCorrect has already
            ' excluded the normal and main-source-header states.
            If document.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdMainDocumentOnly Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The comparison is case-insensitive on the full path. For example, a source named
            ' "W\List.xlsx" matches a working folder W with a resource name "list.xlsx", because
            ' both lower-case to "w\list.xlsx". A link to the copy in the source folder does not
            ' match.
            If document.MailMerge.DataSource.Name.ToLower <> IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")).ToLower Then
                result.Score = 0
                ' The "#1" placeholder in the message is replaced with the data source name
                ' actually attached, so the learner sees what was linked.
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", document.MailMerge.DataSource.Name)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If document.MailMerge.MainDocumentType <> Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Everything is OK so full points.
            result.Score = 100
            ' Reached only when all four checks pass.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_Test_Error)

            Trace.TraceError(("Error : " & myEx.ToString))

            Throw myEx

        Finally
            ' Runs on every exit, including the early grading returns, so the document reference
            ' is dropped once grading is over.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the setup: the parameters are restored into Word, the working and other files are
    ''' closed, the user parameters are restored and the working folders are closed. Each step that
    ''' returns a state stops at the first non-Ok one.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim ready As Base.AssignedUnit.ReadyState

            ready = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A non-Ok state is returned unchanged, except that a None state first still tries to
            ' close the files in both folders; a failure from that cleanup is returned instead.
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ready.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyToBeDeleted As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If readyToBeDeleted.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyToBeDeleted
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

            'Custom code underneath

            'Restore the user parameters in the document. Avoid IE Popup
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ready = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

            ' Runs after the other files are closed and before the folders are cleaned up.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

            ready = My.Component.TestComplete.FinalTasks(Me.Resources)
            If ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exGeneric As Exception

            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_TestComplete_Error)

            Trace.TraceError(("Error : " & myEx.ToString))

            Throw myEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True only when the document's name equals File_DestinationName_1 (ignoring case),
    ''' bookmark "e01" exists and the merge state is neither a plain document nor main plus source
    ''' plus header; Test checks the data source path and the document type separately.
    ''' </summary>
    Private Function IsMergeCorrect(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "IsMergeCorrect")

        Try
            'Check that the document has the expected file name.
            If document.Name.ToLower <> Me.Resources.GetStringValue("File_DestinationName_1").ToLower Then
                TraceHelp.FinTrace(Me.GetType().ToString, "IsMergeCorrect")
                Return False
            End If

            If Not document.Bookmarks.Exists("e01") Then
                TraceHelp.FinTrace(Me.GetType().ToString, "IsMergeCorrect")
                Return False
            End If

            ' Or is not short-circuiting, so State is read twice; either state rejects the
            ' document.
            If document.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdNormalDocument Or document.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdMainAndSourceAndHeader Then
                TraceHelp.FinTrace(Me.GetType().ToString, "IsMergeCorrect")
                Return False
            End If

            'On indique que l'opération est une réussite. La tache est donc accomplie
            TraceHelp.FinTrace(Me.GetType().ToString, "IsMergeCorrect")
            Return True

        Catch ex As En.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "IsMergeCorrect")
            Throw
        Catch exGeneric As Exception

            ' Wrapped with the IsMergeCorrect number, which Test then rethrows as a
            ' WindowsApplicationException without wrapping it again.
            Dim myEx As New En.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du IsMergeCorrect de la classe : " & Me.GetType().ToString,
                exGeneric)
            myEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8706_IsMergeCorrect_Error)

            Trace.TraceError(("Error : " & myEx.ToString))

            Throw myEx

        End Try
    End Function

#End Region

End Class
