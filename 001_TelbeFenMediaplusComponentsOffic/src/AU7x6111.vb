' Runs one Outlook exercise as a sequence of overridden phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the environment and saves registry and user
' settings into the userParameters field, and TestComplete restores them from that same field.
' Init builds the exercise folder under the Inbox, PreTest and Test find that folder again to
' check it, and TestComplete deletes its view. Test scores the user from the current mail
' selection and the state of a print dialog. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with a phase-specific error number.
Imports Microsoft.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Each lifecycle override returns the first non-Ok ReadyState it meets, and otherwise hands its
''' result to the base class implementation.
''' </summary>
Friend Class AU7x6111
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one per phase plus one for
    ''' the selection check, so a logged error shows where it was raised.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x6111_PreInit_Error = 42506523
        AU7x6111_Init_Error = 42506524
        AU7x6111_InitComplete_Error = 42506525
        AU7x6111_PreTest_Error = 42506526
        AU7x6111_Test_Error = 42506527
        AU7x6111_TestComplete_Error = 42506528
        AU7x6111_isCorrectMailsSelected_Error = 42506529

    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Holds the settings saved in PreInit until TestComplete restores them, so it has to be a
    ''' field that lives across phases rather than a local.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds, views and deletes the exercise folder; Init, InitComplete, PreTest, Test and
    ''' TestComplete all go through this one instance.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    ''' <summary>
    ''' Looks up window handles and reads print-dialog controls for Test and CloseBDDPrint.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox

#End Region

#Region "Property"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Casts the base Paths to the Outlook component's Paths type so that SourceFilePath and
    ''' Workingfolder can be reached; the cast throws if the base holds a different type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that is not Ok is returned as it is, so
    ''' later steps such as opening the Inbox never run on a failed check.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Check Resources
            Dim ret As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.IsDialogBoxClosed()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Save registry keys
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'verify if printer exist
            ret = My.Component.ApplicationManager.IsPrinterExist()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' Shared pre-initialisation work, given the application process name from resources
            ' and the typed Paths.
            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'verify if Account exist
            ret = My.Component.PreInit.isCorrectAccount()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'save parameters of user
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the Inbox in a maximized explorer before FinalTasks, and Init later creates
            ' the exercise folder under that same default folder.
            common.displayExplorer(Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ret = My.Component.PreInit.FinalTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On the success path the trace is closed and the base class decides the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one resource-named file from the source path into the working folder, then creates
    ''' and fills the exercise folder under the Inbox and displays it.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim _fileInfos As FileInfos
        Dim _folderInfos, _folderInfo As FolderInfos
        Dim _folder As Interop.Outlook.MAPIFolder = Nothing

        Try

            Dim ret As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ret
            End If


            ' tos and cats files copy 
            _folderInfos = New FolderInfos
            ' The source and destination folders come from the component Paths; the file names
            ' come from the resource keys File_SourceName_1 and File_DestinationName_1.
            _folderInfos.SourceFolder = Paths.SourceFilePath
            _folderInfos.DestinationFolder = Paths.Workingfolder

            _fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            _folderInfos.FileInfosList.Add(_fileInfos)

            ' tos and cats files copy 
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(_folderInfos, False)


            ' The folder is created before it is fetched on the next line, so
            ' getJalralorExerciseFolder can find it here and in the later phases.
            jalralorManager.createJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' get the jalralor folder
            _folder = jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' The new folder is filled with items using Paths, and is then shown so that
            ' InitComplete's ActiveExplorer().CurrentFolder() points at it.
            jalralorManager.createJalralorItems(_folder, Paths)
            common.displayFolder(_folder)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally

            ' The locals are cleared whether the phase succeeds or throws.
            _folderInfos = Nothing
            _fileInfos = Nothing
            _folderInfo = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Applies a message view to the folder Init displayed, then clears the working folder whose
    ''' copied file Init has already used.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim ret As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If


            ' positionnement sur le dossier jalralor exercise et tri du dossier: jalralor crée un dossier jalralor exercise 
            jalralorManager.applyFolderView("JALRALOR", CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).CurrentFolder(), Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' Empties the working folder that Init copied into.
            common.emptyTheFolder(Paths.Workingfolder)

            ret = My.Component.InitComplete.FinalTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Gate checks before Test: printer, common tasks, an open explorer, a mail explorer, then that
    ''' the exercise folder exists, is active, has the expected item count and holds the item tagged
    ''' mail-2; the first failure is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim _folder As Interop.Outlook.MAPIFolder = Nothing

        Try

            Dim ret As AssignedUnit.ReadyState = My.Component.ApplicationManager.IsPrinterExist()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If


            ' verification common taches
            ret = My.Component.PreTest.CommonTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If


            ret = My.Component.PreTest.hasExplorer()  ' verification si il y à un explorer dans la vue
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' activation explorer JALRALOR
            My.Component.ApplicationManager.Activate(False)

            ' verification si la selection est correcte
            ret = My.Component.PreTest.hasCorrectExplorer(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook.OlItemType.olMailItem)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' get the jalralor folder
            _folder = jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' verification si il exist le dossier jalralor exercise
            ret = My.Component.PreTest.FolderExists(_folder)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' verification si le dossier Jalralor exercise est actif 
            ret = My.Component.PreTest.isFolderActive(_folder)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' verification si le dossier Jalralor exercise contient le bon nombre d'items
            ret = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(_folder)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' verification si l'item est dans le dosssier Jalralor exercise
            ret = My.Component.PreTest.hasCorrectItemInFolder("mail-2", _folder, True)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If


            ret = My.Component.PreTest.FinalTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' An exercise the user got wrong still returns Ok with Score 0 and a resource message; only
    ''' exceptions signal errors. The checks run in order, and the first failure picks the message:
    ''' selection wrong gives Html_Response_E, no dialog gives Html_Response_A, wrong print style
    ''' gives Html_Response_D, attachment option off gives Html_Response_C, and passing every check
    ''' gives 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced at once, so the caller gets a fresh object on every early return.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim hwndWnd As IntPtr

        Try

            'la selection des mails doit etre ceux d'exercice 
            If Not isCorrectMailsSelected() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The whole var_dialogboxnames string is passed here, whereas CloseBDDPrint splits it
            ' on semicolons; a zero handle means no dialog was found.
            hwndWnd = dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames"), True, 0, False)
            If hwndWnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérification du PrintStyle
            If Not dialogBox.isMemoPrintStyle(hwndWnd, My.Component.Resources.AuResources.GetStringValue("var_printStyle")) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérification des options
            If Not dialogBox.isCheckedOption(hwndWnd, My.Component.Resources.AuResources.GetStringValue("var_attachmentCheckBox")) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The excercise has well been done
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When CommonTasks is Ok, user parameters are restored, the folder view is deleted, registry
    ''' values are restored and FinalTasks is run before the base class is called. Otherwise
    ''' registry values are restored and the state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ret As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                My.Component.TestComplete.RestoreParamUser(userParameters)
                ' Fetches the exercise folder again and removes the view that InitComplete applied
                ' to it.
                jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox))
                My.Component.TestComplete.RestoreRegistryValues(userParameters)

                My.Component.TestComplete.FinalTasks(Paths)

            ElseIf ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' For ShowDialogAndWaitForManualAction the registry is left as it is, so the saved
                ' values are still in userParameters for a later call; every other non-Ok state
                ' restores them before returning.
                If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return ret

            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region


#Region "Friend Methods"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' When var_dialogboxnames is not the literal "null", looks up each semicolon-separated dialog
    ''' name, first maximizing the active explorer's window on the first pass.
    ''' </summary>
    Private Sub CloseBDDPrint()

        ' The literal text "null" in resources means no dialog names are configured, so the method
        ' does nothing.
        If Resources.GetStringValue("var_dialogboxnames") <> "null" Then

            Dim hwndWindows As IntPtr
            Dim windowNames() As String

            windowNames = Resources.GetStringValue("var_dialogboxnames").Split(";"c)

            For index As Integer = 0 To windowNames.Length - 1
                ' Runs only on the first name: the explorer window is found by its caption and the
                ' rctrl_renwnd32 class, then shown maximized.
                If index = 0 Then 'explorer
                    Dim ptrWindow As IntPtr = dialogBox.findHwndWindow(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Caption, "rctrl_renwnd32")
                    dialogBox.showHwndWindow(ptrWindow, Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                End If

                ' #32770 is the standard Windows dialog window class; if no handle is found,
                ' getHwndWindow is used as a second lookup.
                hwndWindows = dialogBox.findHwndWindow(windowNames(index), "#32770")
                If hwndWindows.ToInt32 = 0 Then
                    hwndWindows = dialogBox.getHwndWindow(windowNames(index), True, 0, False)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' True only when exactly two items are selected, both are MailItems in the exercise folder,
    ''' and at least one carries the mail-2 user property. For example, one mail from the exercise
    ''' folder and one from the Inbox fails the folder-path test.
    ''' </summary>
    Private Function isCorrectMailsSelected() As Boolean

        'Trace Help
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectMailsSelected")

        Dim folder As Interop.Outlook.MAPIFolder = Nothing

        Try
            folder = jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' Outlook Selection is 1-based, so with a count of exactly 2 the indexes 1 and 2 below
            ' are valid.
            If CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection.Count <> 2 Then Return False
            If Not TypeOf (CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(1)) Is Interop.Outlook.MailItem Or Not TypeOf (CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(2)) Is Interop.Outlook.MailItem Then Return False

            ' VB Or does not short-circuit, so the Parent of both mails is read before the result
            ' is tested.
            If Not TypeOf CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(1), Interop.Outlook.MailItem).Parent Is Interop.Outlook.MAPIFolder Or Not TypeOf CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(2), Interop.Outlook.MailItem).Parent Is Interop.Outlook.MAPIFolder Then Return False
            ' Folder paths are compared after ToLower, so a difference only in letter case still
            ' counts as the same folder.
            If CType(CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(1), Interop.Outlook.MailItem).Parent, Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> folder.FolderPath.ToLower() Or CType(CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(2), Interop.Outlook.MailItem).Parent, Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> folder.FolderPath.ToLower() Then Return False
            ' And means the check fails only when neither mail has the mail-2 property; it is
            ' enough for one of them to have it.
            If CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(1), Interop.Outlook.MailItem).UserProperties("mail-2") Is Nothing And CType(CType(CType(My.Component.ApplicationManager.Application, Interop.Outlook._Application).ActiveExplorer(), Interop.Outlook._Explorer).Selection(2), Interop.Outlook.MailItem).UserProperties("mail-2") Is Nothing Then
                Return False
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectMailsSelected")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectMailsSelected de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6111_isCorrectMailsSelected_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectMailsSelected")
            Throw newEx

        Finally

            ' The folder reference is dropped on every exit path, including after an exception.
            folder = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectMailsSelected")
        Return True

    End Function

#End Region


End Class
