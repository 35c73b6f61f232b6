' Drives one Word exercise through the plugin lifecycle (PreInit, Init, InitComplete, PreTest,
' Test and TestComplete), with each phase wrapped in start and end trace calls. PreInit checks the
' application, empties a folder and saves settings into userParameters. Init copies the source
' file into the working folder, opens the copy in Word, protects it so only comments are allowed,
' and keeps it in the document field. PreTest runs readiness checks and returns the first state
' that is not Ok. Test scores 100 when the document has a password and 0 otherwise, and
' TestComplete restores the saved settings and closes the files. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number.
Imports System
Imports System.Diagnostics
Imports System.threading
Imports System.runtime.InteropServices
Imports System.text.RegularExpressions
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.interop

Imports wd = Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
''' <summary>
''' The phases share state only through the two fields below, so Init must run before PreTest and
''' Test. Test clears document, so a second Test without a new Init finds no document.
''' </summary>
Friend Class AU3x8908
    Inherits AssignedUnitModel

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths; every folder and file path used for copying, opening and closing comes from
    ''' this value.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Structures/Enumerations/Attributes"

    ''' <summary>
    ''' Holds one error number per phase; the matching Catch block sets it on the wrapped exception,
    ''' so a logged number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8908_PreInit_Error = &H4711E97
        AU3x8908_Init_Error = &H4711E98
        AU3x8908_InitComplete_Error = &H4711E99
        AU3x8908_PreTest_Error = &H4711E9A
        AU3x8908_Test_Error = &H4711E9B
        AU3x8908_TestComplete_Error = &H4711E9C
    End Enum

#End Region

#Region "Attributes"
    ''' <summary>
    ''' Filled in PreInit, handed to SaveParamDocument in Init, and handed to RestoreParamDocument
    ''' and RestoreUserParameters in TestComplete.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, passed to the PreTest checks, read in Test, and set back to Nothing when
    ''' Test ends, whatever the outcome.
    ''' </summary>
    Dim document As wd.Document = Nothing
#End Region

#Region "Default public methods"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim rReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' If the application check is not Ok, its state is returned unchanged before any
            ' folder is touched.
            rReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rReadyState
            End If

            ' Clears the folder given by Paths(Resources, False) so the run starts from an empty
            ' folder; TestComplete later passes the same folder to CloseAllFilesInJalralorFolders.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False)) ' Supprime tout

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            ' Settings are captured only after the common tasks succeed; if an earlier step
            ' throws, userParameters keeps its previous value.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' logged with Trace.TraceError, and thrown with the original kept as inner exception.
            Dim exThrownError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_PreInit_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exThrownError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit is reached only when every step above completed without an early
        ' return.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fciFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim fccFolderCopy As Client.Plugin.Base.Component.FolderInfos
            fccFolderCopy = New Client.Plugin.Base.Component.FolderInfos
            ' Copies one file, named by File_SourceName_1 and File_DestinationName_1, from the
            ' source folder into the working folder. The path opened below uses the same
            ' destination key, so the two must match.
            fccFolderCopy.SourceFolder = Paths.SourceFilePath
            fccFolderCopy.DestinationFolder = Paths.WorkingFolder(Resources)
            fciFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fccFolderCopy.FileInfosList.Add(fciFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fccFolderCopy)

            ' Opens the copy in the working folder, not the source file, so edits never reach the
            ' original.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()
            ' Half-second pauses separate activation, protection and the view setup that follows,
            ' giving the running Word instance time between these calls.
            Threading.Thread.Sleep(500)
            ' Protection allowing only comments is applied before the view and parameter setup;
            ' Test later looks only at HasPassword.
            document.Protect(wd.WdProtectionType.wdAllowOnlyComments, False, "", False, False)
            Threading.Thread.Sleep(500)
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exThrownError As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_Init_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exThrownError
        Finally
            fciFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' Adds no work of its own beyond tracing; the result comes from the base InitComplete.
        Try
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exThrownError As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_InitComplete_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exThrownError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim rReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The checks run in a fixed order, and the first state that is not Ok is returned at
            ' once. For example, if GetDocument fails, IsDocumentActive, ViewIncorrect and
            ' BookmarkExists are never called.
            rReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If

            ' activation du bon document
            My.Component.ApplicationManager.Activate()

            ' Receives the document field and the same working-file path opened in Init, so it
            ' checks the copy Init created.
            rReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If

            ' controle que la vue est protégée sinon on track
            rReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If

            ' Requires a bookmark named e01 in the document; more names can be added to the array.
            rReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exThrownError As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_PreTest_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exThrownError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is replaced on entry, so the caller's earlier value is discarded even if an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Document resolves to the document field because Visual Basic names are
            ' case-insensitive. With no password the score is 0 with the Html_Response_SRF message
            ' and Ok is returned early; with a password the score is 100 with HtmlWellDone.
            If Document.HasPassword = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exThrownError As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_Test_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exThrownError
        Finally
            ' Runs on every exit, including the early return and thrown errors, so a later Test
            ' finds Nothing until Init opens the file again.
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim rReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Any state other than Ok ends the phase. When the state is None, all files in the
            ' working and emptied folders are closed first, and if that close fails its state is
            ' returned instead of None.
            rReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    rCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If rCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rReadyState
            End If

            ' Restores the document settings and closes working file 1 before the other files;
            ' neither call's result is checked.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            rReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rReadyState
            End If

            ' User settings are restored only after CloseOtherFiles returns Ok; otherwise the
            ' settings saved in PreInit are not put back.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            rReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rReadyState
            End If

            ' The base TestComplete is reached only when every step here returns Ok.
            rReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If rReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rReadyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exThrownError As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exThrownError.ErrorNumber = enuExceptionNumber.AU3x8908_TestComplete_Error
            Trace.TraceError("Error : " & exThrownError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exThrownError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
