' Drives a Word document through the plugin's lifecycle phases. PreInit checks Word, empties the
' working folder and captures user parameters. Init copies two resource-named files into the
' working folder and opens the first one. InitComplete turns the active document into a
' form-letter mail-merge main document, using the second file as its data source. PreTest runs a
' chain of document checks, and TestComplete restores parameters and closes files. The fields
' userParameters and document carry state between phases, so PreInit must run before Init and Init
' before the later phases.
#Region " Imports "
Imports System.Diagnostics
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

#End Region

''' <summary>
''' Each phase override traces its entry and exit. When its own steps succeed, it returns the base
''' class result for that phase.
''' </summary>
Friend Class AU3x8707
    Inherits AssignedUnitModel

#Region " Fields "
    ''' <summary>
    ''' Filled in PreInit, passed to SaveParamDocument in Init, and handed back in TestComplete to
    ''' RestoreParamDocument and RestoreUserParameters. If PreInit never ran, those calls receive
    ''' Nothing.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set in Init by opening the working copy of the first file. PreTest passes it to GetDocument
    ''' together with the same file path, then to the active, bookmark and merged-document checks.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. The getter uses CType, so a pioPaths object of an
    ''' incompatible type raises InvalidCastException on every read.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get

        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' The Word validity check comes first because the purge, the image-file closing and the
    ''' parameter capture all assume a usable application.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState

        ' A WindowsApplicationException passes through unchanged after the trace is closed. Any
        ' other exception is wrapped with this phase's error number, logged, and thrown instead.
        ' The other phases follow the same pattern.
        Try
            'Is Word Valid?
            returnValue = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' A non-Ok state is returned as is, so the caller sees the reason and none of the
            ' later steps run.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return returnValue
            End If

            'Purge of the working folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources, False))

            'Close all images files (if open) which are used by the allocation.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Save UserParameters
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' FinTrace is called on every exit path, both returns and throws, so each DebutTrace
            ' is always paired.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim iex As TelbeFen.Common.Exceptions.WindowsApplicationException
            iex = New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8707_PreInit_Error
            Trace.TraceError("Error : " & iex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw iex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' After success the base PreInit result is returned, not the local returnValue from the
        ' validity check.
        Return MyBase.PreInit
    End Function

    'init the process of the working file.
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try
            'copy files to the destination directory
            Dim foldersInfos As Client.Plugin.Base.Component.FolderInfos
            ' The source is Paths.SourceFilePath and the destination is the working folder
            ' overload without the False argument, the same folder that InitComplete and
            ' TestComplete use.
            foldersInfos = New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' File 1 becomes the document opened below. File 2, added next, is the data source
            ' attached in InitComplete. Both are copied by the single FileCopy call.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfos)

            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            foldersInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before Documents.Open, which opens the destination copy under
            ' the resource name File_DestinationName_1. PreTest later looks up that same path.
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)

            'Open the working file.
            'Use "document" for editing the document.
            Me.document = My.Component.ApplicationManager.Application.
                Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activate the opened file document.
            document.Activate()

            'Manage the view depends of the Page Mise en Page for the testing and the purge of the temp folders
            My.Component.Init.ManageInitialView(Paths)

            'Save Settings
            My.Component.Init.SaveParamDocument(userParameters)

            'process final task
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim iex As TelbeFen.Common.Exceptions.WindowsApplicationException
            iex = New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' A distinct error number lets Init failures be told apart from failures in the other
            ' phases.
            iex.ErrorNumber = enuExceptionNumber.AU3x8707_Init_Error
            Trace.TraceError("Error : " & iex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw iex

        Finally
            ' Runs on success and on failure alike, clearing the local FileInfos reference before
            ' the phase exits.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Works on ActiveDocument rather than the document field, so it relies on Init having
    ''' activated the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' With no document open there is no active document, so all four steps are skipped and
            ' the phase still returns the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'Update the fields of the active document.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                'Transforme to MainDocument
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

                'Open the XML
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("File_DestinationName_2")))

                'Save the document.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If
        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim iex As TelbeFen.Common.Exceptions.WindowsApplicationException
            iex = New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' The message text matches Init's, so only ErrorNumber shows that the failure came
            ' from InitComplete.
            iex.ErrorNumber = enuExceptionNumber.AU3x8707_InitComplete_Error
            Trace.TraceError("Error : " & iex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw iex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    'Return True if the working file is ok to be treated.
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Checks run in a fixed order: common tasks, application activation, document lookup,
        ' active document, view, bookmarks, merged state. The first non-Ok state is returned and
        ' the rest are skipped.
        Try
            'Standard test
            returnValue = My.Component.PreTest.CommonTasks(Resources, False)
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            'Activate ApplicationManager
            My.Component.ApplicationManager.Activate()

            'Set as "document" the opened working file.
            returnValue = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Receives the document field and the working-file path built from the same resource
            ' key used in Init.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            'verify if the document is active.
            returnValue = My.Component.PreTest.IsDocumentActive(Resources, document)
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            'Verify if the view is Incorrect
            returnValue = My.Component.PreTest.ViewIncorrect(Resources)
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            'Verify if the template bookmark exists
            returnValue = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            ' Both bookmark names are passed in one array. A non-Ok result here means the
            ' merged-document check never runs.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            'Verify if the document is a merged document
            returnValue = My.Component.PreTest.isMergedDocument(Resources, document)
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim iex As TelbeFen.Common.Exceptions.WindowsApplicationException
            iex = New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8707_PreTest_Error
            Trace.TraceError("Error : " & iex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' The base result is reached only when every check above returned Ok.
        Return MyBase.PreTest
    End Function

    'Return True if the working file was tested.
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Dim returnValue As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'CommonTasks
            returnValue = My.Component.TestComplete.CommonTasks(Resources, False)
            ' Example: CommonTasks returns None. The folders are then closed; if that close
            ' returns a non-Ok state, that state is returned in place of None, otherwise None
            ' itself is returned. Any other non-Ok state is returned without closing anything.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'CloseAllFilesInJalralorFolders after an error during the commonTask
                If returnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Passes both working-folder overloads, with and without False, as the normal
                    ' path below does.
                    Dim closeReturnValue As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.WorkingFolder(Resources, False), Resources)
                    If closeReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeReturnValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If


            'Restore the original parameters
            'Normaly do nothing in "TestComplete"
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'close working files
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close other opened documents
            'Normaly do nothing in other phases
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' RestoreParamDocument and CloseWorkingFile run before this check and their results
            ' are not tested. A non-Ok state here skips the user-parameter restore, the folder
            ' close and the final tasks.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

            'Restore the directory list
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'CloseAllFilesInJalralorFolders
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.WorkingFolder(Resources, False), Resources)
            ' The same folder-closing helper as the error path above, now run after the user
            ' parameters are restored.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

            'final tasks
            returnValue = My.Component.TestComplete.FinalTasks(Resources)
            ' Final tasks run only after every earlier step returned Ok, so their failure is the
            ' last possible early return.
            If returnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim iex As TelbeFen.Common.Exceptions.WindowsApplicationException
            iex = New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8707_TestComplete_Error
            Trace.TraceError("Error : " & iex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' After all cleanup steps succeed, the base TestComplete result is what the caller
        ' receives.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Each value is set as ErrorNumber on the wrapped exception thrown by the matching phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8707_PreInit_Error = 74521952
        AU3x8707_Init_Error = 74521953
        AU3x8707_InitComplete_Error = 74521954
        AU3x8707_PreTest_Error = 74521955
        AU3x8707_Test_Error = 74521956
        AU3x8707_TestComplete_Error = 74521957
    End Enum

#End Region

End Class
