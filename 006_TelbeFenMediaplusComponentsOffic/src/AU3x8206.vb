' Runs a Word-based assigned unit through the AssignedUnitModel phases. PreInit checks the
' application, empties a folder and saves the user's settings. Init copies the source file into
' the working folder and opens the copy in Word. PreTest checks that document, its view and its
' required bookmarks, and TestComplete restores settings and closes files. The userParameters and
' document fields carry state between phases, so PreInit must run before Init, and Init before
' PreTest and TestComplete.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x8206
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region "Class Variables"
    ''' <summary>
    ''' Filled by PreInit and read later by Init (document parameters) and TestComplete (restore);
    ''' it stays Nothing if PreInit returns early.
    ''' </summary>
    Private userParameters As UserParameters
    Private documentManager As New DocumentManager
    ''' <summary>
    ''' Set by Init to the opened working copy, then handed to the PreTest checks.
    ''' </summary>
    Private document As Document = Nothing
#End Region

#Region "Specific Functions"
    ''' <summary>
    ''' Shadows the base property so callers get the component-specific Paths type. The getter and
    ''' setter share the base field pioPaths, so both views see one object; CType fails if that
    ''' field holds a different Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Class Events"
    '------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Later members take the next values in order, so Init_Error is this value plus 1 and
        ''' TestComplete_Error is this value plus 5.
        ''' </summary>
        AU3x8206_PreInit_Error = &H4711B30
        AU3x8206_Init_Error
        AU3x8206_InitComplete_Error

        AU3x8206_PreTest_Error
        AU3x8206_Test_Error

        AU3x8206_TestComplete_Error
    End Enum

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lerResult As AssignedUnit.ReadyState

            ' Any state other than Ok ends PreInit at once, before the folder is emptied or
            ' settings are saved.
            lerResult = My.Component.PreInit.IsValidApplication(Resources)
            If lerResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lerResult
            End If

            ' Clears the folder given by the Paths default member before common setup runs.
            BaseComponent.FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The settings captured here are put back in TestComplete by RestoreUserParameters.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown unchanged so the error number set by the helper is kept.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged, keeping the
            ' original as the inner exception.
            Dim WindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU3x8206_PreInit_Error)
            Trace.TraceError("Error : " & WindowsApplicationException.ToString)
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsApplicationException
        End Try
        'end trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class decides the final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim fileInfos As BaseComponent.FileInfos
        Try
            Dim folderInfos As BaseComponent.FolderInfos

            'copy source files in the process working folder
            folderInfos = New BaseComponent.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The source and destination file names come from resource keys; the destination name
            ' is read again below to build the path to open.
            fileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            BaseComponent.FileSystem.FileCopy(folderInfos)

            ' Opens the copy in the working folder, not the source file, so the source is left
            ' untouched.
            document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()


            My.Component.Init.ManageInitialView(Paths)
            ' Uses the settings saved in PreInit, so PreInit must have completed first.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As Exceptions.WindowsApplicationException
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU3x8206_Init_Error)
            Trace.TraceError("Error : " & WindowsApplicationException.ToString)
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsApplicationException
        Finally
            ' Runs on success and on failure alike.
            fileInfos = Nothing
        End Try
        'end trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lerReturnValue As AssignedUnit.ReadyState

            ' Each check below returns its own state as soon as it is not Ok, so later checks run
            ' only after earlier ones pass.
            lerReturnValue = My.Component.PreTest.CommonTasks(Resources, False)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerReturnValue
            End If

            ' Word is brought forward before the document checks.
            ApplicationManager.Activate()

            ' Locates the working copy by the same resource-derived path that Init opened.
            lerReturnValue = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerReturnValue
            End If

            lerReturnValue = My.Component.PreTest.IsDocumentActive(Resources, document)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerReturnValue
            End If

            ' Checks the current view, as set up by ManageInitialView in Init.
            lerReturnValue = My.Component.PreTest.ViewIncorrect(Resources)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerReturnValue
            End If

            ' All four named bookmarks must be present in the document for PreTest to pass.
            lerReturnValue = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "t01", "s02", "s03"})
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerReturnValue
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged, keeping its error number; unlike the other phases, no end trace
            ' is written on this path.
            Throw
        Catch ex As Exception
            Dim WindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU3x8206_PreTest_Error)
            Trace.TraceError("Error : " & WindowsApplicationException.ToString)
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsApplicationException
        End Try
        'end trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base result is returned only after every check has passed.
        Return MyBase.PreTest
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lerReturnValue As AssignedUnit.ReadyState

            lerReturnValue = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A None state triggers an early clean-up of files in the two folders. If that
            ' clean-up succeeds, the None state still stops the method at the next test. Example:
            ' CommonTasks gives None and the close gives Ok, so the method returns None.
            If lerReturnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                Dim lerCloseReturnValue As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                If lerCloseReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'end trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return lerCloseReturnValue
                End If
            End If
            ' Any result other than Ok, including None after the clean-up above, ends the method
            ' here, before any settings are restored.
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerReturnValue
            End If


            'Restore the document parameters
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Close the current document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Document parameters are restored, and then the working file is closed, before other
            ' open files are checked.
            lerReturnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerReturnValue
            End If

            'restore user parameters that have been saved in the PreInit function
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' The same folder clean-up as the None branch runs here on the normal path, after the
            ' user's settings are back.
            lerReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerReturnValue
            End If

            ' FinalTasks is the last step, so its failure state is returned even though every
            ' earlier restore has already happened.
            lerReturnValue = My.Component.TestComplete.FinalTasks(Resources)
            If lerReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerReturnValue
            End If
        Catch ex As Exceptions.WindowsApplicationException
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU3x8206_TestComplete_Error)
            Trace.TraceError("Error : " & WindowsApplicationException.ToString)
            'end trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsApplicationException
        End Try
        'end trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every clean-up step returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
