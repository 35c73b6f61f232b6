' Drives a Word exercise through a fixed lifecycle: it checks the environment and saves the user's
' settings, copies a source document into a working folder and opens it, records a baseline,
' validates the document before each test, then restores settings and closes files. The document,
' userParameters, documentManager and initThemeProperties fields carry state from one phase to the
' next. The phases therefore have to run in the order PreInit, Init, InitComplete, and then
' PreTest or TestComplete. In each phase, a WindowsApplicationException is rethrown unchanged, and
' any other exception is wrapped in one that carries that phase's error number.
Imports System.Runtime.InteropServices.Marshal
Imports Office = Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Threading

''' <summary>
''' Each override does its own steps first and calls the matching AssignedUnitModel method only when
''' none of them returned early or threw.
''' </summary>
Friend Class AU3x8307
    Inherits AssignedUnitModel

#Region "Constructor"
    Public Sub New()
        ' Built here because InitComplete writes ParagraphsCount into it and PreTest reads it
        ' back; it is not replaced anywhere else in the class.
        Me.documentManager = New Tools.DocumentManager
    End Sub

#End Region

#Region "Declaration"
    ''' <summary>
    ''' One number per phase is assigned to the wrapping exception, so a logged error shows which
    ''' phase failed; TestComplete's number is used by TestComplete, while AU3x8307_Test_Error is
    ''' not set by any method in this class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8307_PreInit_Error = 74521539
        AU3x8307_Init_Error = 74521540
        AU3x8307_InitComplete_Error = 74521541
        AU3x8307_PreTest_Error = 74521542
        AU3x8307_Test_Error = 74521543
        AU3x8307_TestComplete_Error = 74521544
    End Enum

    ' Les paramètres utilisateur
    Private userParameters As Tools.UserParameters

    ' Le Document à tester
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ' Manage Word document
    Private documentManager As Tools.DocumentManager

    'FInd remplacce Dialog state if Opened
    Private isFindReplaceDBoxOpened As Boolean

    ''' <summary>
    ''' Created fresh at the start of PreTest and TestComplete, and set back to Nothing in their
    ''' Finally blocks, so it never carries over between phases.
    ''' </summary>
    Private dialogBox As Tools.DialogBox

    'A variable to save Theme properties
    Private initThemeProperties As System.Array
#End Region

#Region "Interface"
    ''' <summary>
    ''' Built with the parameterless Guid constructor rather than Guid.NewGuid, so every read
    ''' returns an equal value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Chemins utilisés par la sous-unité d’œuvre
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' Narrows the base field pioPaths to the Word-specific Paths type; CType throws
            ' InvalidCastException if pioPaths holds an object of another type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            ' Writing through to pioPaths keeps the base class and this typed view pointing at the
            ' same object.
            pioPaths = value
        End Set
    End Property
#End Region


#Region "Méthodes d’interface avec Editions Mediaplus"

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Order matters here: the application check comes first, the working folder is emptied
        ' before Init copies into it, and the userParameters saved last are reused by Init and by
        ' TestComplete.
        Try
            'Checks if all applications and folders are ok
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the application check is handed back as is, so the folder is not
            ' emptied and userParameters stays unset.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            'Clear og Working Folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Does Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Backup Personal Information
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original error number and stack trace of an exception that is
            ' already wrapped.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the inner exception attached, logged through
            ' Trace, and tagged with the PreInit number.
            Dim AppEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x8307_PreInit_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try

        ' FinTrace is paired with DebutTrace on every exit path: success, early return and both
        ' catch blocks.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it, whether or not the copy
        ' succeeded.
        Dim moFileInfos As Client.Plugin.Base.Component.FileInfos


        Try
            'Fichier à copier 
            Dim mesFichiers As New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source folder into the working folder, renaming
            ' File_SourceName_1 to File_DestinationName_1 (both read from Resources).
            mesFichiers.SourceFolder = Paths.SourceFilePath
            mesFichiers.DestinationFolder = Paths.WorkingFolder(Resources)
            moFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            mesFichiers.FileInfosList.Add(moFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(mesFichiers)

            ' Opens the copy, not the source, using the same File_DestinationName_1 resource as
            ' the copy, so the two names must agree; PreTest builds the same path again.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Makes the newly opened document the active one before the view and parameter setup,
            ' which work through the application rather than through this document.
            document.Activate()

            'Set windows word
            My.Component.Init.ManageInitialView(Paths)

            'Save the parameters
            My.Component.Init.SaveParamDocument(userParameters)

            'put the screen in text front if multiple screen is on
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x8307_Init_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
            moFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Both are declared as Object and outside the Try so that the late-bound calls below can
        ' use them and the Finally block can clear them.
        Dim mobjfind As Object = Nothing
        Dim mobjReplacement As Object = Nothing

        ' Invoking the OfficeTheme default member on the document theme produces the array kept in
        ' initThemeProperties, which PreTest later compares with the document's current theme.
        Dim mobjOfficeTheme As Tools.OfficeTheme = New Tools.OfficeTheme()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' ParagraphsCount is set before and after the Find reset; the second value overwrites the
        ' first and becomes the baseline that PreTest checks.
        Try
            'Save paragraphs count of the assigned unit
            documentManager.ParagraphsCount = document.Paragraphs.Count

            'Initialize themes properties by theme choice by the user
            'This step is very important
            initThemeProperties = mobjOfficeTheme(document.DocumentTheme)

            'Setting default Word values
            mobjfind = My.Component.ApplicationManager.Application.Selection.GetType().InvokeMember("Find", Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Selection, New Object() {})
            ' Find is reached through InvokeMember with GetProperty and called with InvokeMethod,
            ' so the member names are only checked at run time; a bad name raises an exception
            ' that is wrapped with the InitComplete number.
            mobjfind.GetType().InvokeMember("ClearFormatting", Reflection.BindingFlags.InvokeMethod, Nothing, mobjfind, New Object() {})

            ' The Replacement formatting is cleared as well as Find, so both halves of Find and
            ' Replace start with no format criteria.
            mobjReplacement = mobjfind.GetType().InvokeMember("Replacement", Reflection.BindingFlags.GetProperty, Nothing, mobjfind, New Object() {})
            mobjReplacement.GetType().InvokeMember("ClearFormatting", Reflection.BindingFlags.InvokeMethod, Nothing, mobjReplacement, New Object() {})

            'Save paragraphs count of the assigned unit
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x8307_InitComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        Finally
            ' Only the local references are dropped here, on success and on failure alike.
            mobjfind = Nothing
            mobjReplacement = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The checks run in sequence, and the first one that does not return Ok is handed back, so the
    ''' checks after it do not run.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The Find and Replace state is read before the dialog is closed, so that it can be
        ' reopened after Word is brought to the front.
        Try
            'Object for find dialog box
            dialogBox = New Tools.DialogBox()

            'Get Find and Replace state
            isFindReplaceDBoxOpened = dialogBox.isFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            'Close find and replace dialog if already opened
            If isFindReplaceDBoxOpened Then dialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            'Common tasks
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Returning here leaves a previously open Find and Replace dialog closed, because the
            ' reopen step comes later.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Monter Word au premier plan
            My.Component.ApplicationManager.Activate()

            'Open the Find And Replace window if already opened
            If isFindReplaceDBoxOpened Then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")

            'Get the first document of the Word File
            retour = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the document field together with the working file path built as
            ' in Init.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Is the word document opened?
            retour = My.Component.PreTest.IsDocumentActive(Resources, document)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Check word main view
            retour = My.Component.PreTest.ViewIncorrect(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Test bookmark exists
            retour = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "s02", "s03", "s04", "s05", "s06"})
            ' The seven names e01 and s01 to s06 are passed together in a single call.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Test paragraphs count
            retour = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            ' The count is checked against the ParagraphsCount that InitComplete stored in
            ' documentManager.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'test theme
            retour = My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
            ' Compares the current theme with initThemeProperties; if InitComplete has not run,
            ' that field is still Nothing.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x8307_PreTest_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        Finally
            ' Finally also runs on the early Return paths, so dialogBox is cleared whichever way
            ' PreTest exits.
            dialogBox = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The dialog is closed here as in PreTest, but this method never reopens it.
            dialogBox = New Tools.DialogBox()

            'Get Find and Replace state
            isFindReplaceDBoxOpened = dialogBox.isFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            'Close find and replace dialog if already opened
            If isFindReplaceDBoxOpened Then dialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            retour = My.Component.TestComplete.CommonTasks(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the files in the working folder and in
                ' Paths(Resources, False) are closed first; a non-Ok result from that close
                ' replaces None as the return value.
                If (retour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'We check existing file(s) when the work is reconced ok by the user
                    Dim mobjReturn As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If mobjReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return mobjReturn
                    End If
                End If
                ' Any non-Ok state other than None is returned straight away, with no restore or
                ' close step run.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour

            End If

            'Reset Word initial value and close the document
            'this action has to come before because of a Word message clocker during the close of WorkingFile : the format of this file
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Force close of Working File
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'close all other files
            retour = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreUserParameters, so the user's saved parameters
            ' are not put back on this path.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            'Restoring user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Final tasks
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' Uses the same folders as the close on the None branch above; here it runs only after
            ' the working file and other files are closed and the user parameters are restored.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            ' Only when FinalTasks also returns Ok does the method reach the base TestComplete.
            retour = My.Component.TestComplete.FinalTasks(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x8307_TestComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        Finally
            dialogBox = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
