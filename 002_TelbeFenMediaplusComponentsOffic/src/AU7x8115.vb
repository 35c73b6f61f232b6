' Runs one Outlook exercise step through the assigned-unit lifecycle and scores whether the
' Outlook reminder dialog is open at test time. PreInit checks Outlook, open dialogs and the
' account. It saves registry values and user parameters into the shared userParameters field,
' records the appointment-reminder setting and shows the Inbox maximized. InitComplete turns that
' setting off and closes any reminder dialog already open, so Test starts from a known state. Test
' looks for the dialog through hwndReminderWindowOpened and gives 100 or 0. TestComplete writes
' back what PreInit saved, so it relies on PreInit having filled userParameters first.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x8115
    Inherits AssignedUnitModel



#Region "Variables locales"

    ' Necessary to restore user's environment
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows the Inbox explorer in PreInit and the active explorer's current folder in Init.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Finds windows by text and class for hwndReminderWindowOpened, and closes the reminder dialog
    ''' in InitComplete and TestComplete.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Reads and writes the appointment-reminder setting: PreInit reads it, InitComplete sets it to
    ''' False and TestComplete writes the saved value back.
    ''' </summary>
    Private registry As New Tools.Registry

#End Region


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property




#Region "Méthodes"

    ''' <summary>
    ''' Shadows the base property with the Outlook-specific Paths type; DirectCast throws
    ''' InvalidCastException if the base holds any other Paths type, and the setter stores straight
    ''' into the base.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Each check runs in order, and the first one not Ok is returned at once, so later steps do
    ''' not run. MyBase.PreInit() is reached only when every check, including FinalTasks, is Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Init assigned unit
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Check if Outlook is up
            readyState = My.Component.PreInit.IsValidApplication
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Check if !! Dialog Box are closed
            readyState = My.Component.PreInit.IsDialogBoxClosed
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Save registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Common prerequisites (Check if necessary directories are existing, check ...)
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'Check account
            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Save user parameters
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Read after the user parameters are saved and before InitComplete switches the
            ' setting off, so TestComplete can write the user's own value back.
            userParameters.apptReminder = registry.getApptReminder

            ' Opens Outlook on the Inbox, maximized, before the exercise starts.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)


            ' Tasks to execute before ending the method

            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException is rethrown unchanged so its own error number
            ' survives. Only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Tags the wrapped error with the PreInit number from enuExceptionNumber so callers
            ' can tell which phase failed.
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_PreInit_Error
            Trace.TraceError("Error : " & auException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw auException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Runs the common init tasks, returning their state if it is not Ok, then shows the active
    ''' explorer's folder and ends with FinalTasks and MyBase.Init().
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Common tasks (Clear toolbox, clear errors Listview, ...)
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            ' Should display only the JALRALOR Folder 
            Dim folderInfosSrcDst As New FolderInfos
            folderInfosSrcDst.SourceFolder = Paths.SourceFilePath
            folderInfosSrcDst.DestinationFolder = Paths.Workingfolder

            ' Casts the application object to the Outlook _Application interface to reach
            ' ActiveExplorer, then passes that explorer's CurrentFolder to displayFolder.
            common.displayFolder(CType(CType(My.Component.ApplicationManager.Application, _Application).ActiveExplorer, _Explorer).CurrentFolder)


            ' Tasks to execute before ending the method
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_Init_Error
            Trace.TraceError("Error : " & auException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw auException
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Prepares the test state after the common tasks pass. It turns the reminder setting off and
    ''' closes any reminder dialog already on screen.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Common tasks 
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            ' Turned off together with closing any open reminder dialog below, so a dialog found
            ' by Test was not already open before the exercise.
            registry.setApptReminder(False)

            ' find hwnd window opened
            Dim hwnd As IntPtr = hwndReminderWindowOpened()

            ' A zero handle means no matching dialog was found, so there is nothing to close.
            If hwnd.ToInt32() <> 0 Then
                ' Close Dialog Box 
                dialogBox.closeWindow(hwnd)
            End If

            ' Final tasks   
            readyState = My.Component.InitComplete.FinalTasks(True)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_InitComplete_Error
            Trace.TraceError("Error : " & auException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw auException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Checks that the common prerequisites pass and that Outlook has an explorer window before
    ''' activating the application and running the final pre-test tasks.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Common prerequisites (Check if necessary directories are existing, check ...)
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Activation comes only after hasExplorer is Ok, so there is an explorer window to
            ' bring forward.
            My.Component.ApplicationManager.Activate(False)

            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_PreTest_Error
            Trace.TraceError("Error : " & auException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw auException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' The outcome goes in result.Score, not in the returned state. Both branches return Ok, with
    ''' Score 0 when the reminder dialog is missing and 100 when it is open.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before the Try, so the caller's ByRef variable holds a new Result even when the
        ' search throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Zero covers both "dialog not found" and "search failed", since
            ' hwndReminderWindowOpened returns zero in both cases.
            If hwndReminderWindowOpened.ToInt32() = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                ' Still Ok, because a missing dialog is a valid answer scored 0, not a failure of
                ' the step.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_Test_Error
            Trace.TraceError("Error : " & auException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw auException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Restores the user's environment in this order: user parameters, reminder setting, closing
    ''' the dialog, registry values, then FinalTasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try

            ' Common tasks 
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks ask for a manual action, the registry is left as it is.
                ' Any other non-Ok state restores it before returning.
                If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return readyState
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Writes back the value PreInit read, undoing the False set in InitComplete.
            registry.setApptReminder(userParameters.apptReminder)


            ' find hwnd window opened
            Dim hwnd As IntPtr = hwndReminderWindowOpened()
            ' Closes the reminder dialog the user opened so it does not stay on screen after the
            ' exercise.
            If hwnd.ToInt32() <> 0 Then
                ' Close Dialog Box 
                dialogBox.closeWindow(hwnd)
            End If


            ' Restore registry values
            My.Component.TestComplete.RestoreRegistryValues(userParameters)


            ' Final tasks   
            readyState = My.Component.TestComplete.FinalTasks(Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim auException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            auException.ErrorNumber = enuExceptionNumber.AU7x8115_TestComplete_Error
            Trace.TraceError("Error : " & auException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw auException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region


    ''' <summary>
    ''' Returns the reminder dialog's handle only when both the dialog and its button are found. It
    ''' returns zero when either is missing, and also when an exception is caught, because the
    ''' function then ends without a Return and VB gives the IntPtr default, IntPtr.Zero.
    ''' </summary>
    Private Function hwndReminderWindowOpened() As IntPtr
        TraceHelp.DebutTrace(Me.GetType.ToString, "hwndReminderWindowOpened")

        Try
            ' "#32770" is the standard Win32 dialog window class. The title text comes from the
            ' Var_Reminder_Title resource, and 0 is given as the last argument for this top-level
            ' search.
            Dim hwndWindowFrm As IntPtr = dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_Reminder_Title"), "#32770", True, 0)

            If hwndWindowFrm = System.IntPtr.Zero Then
                Return IntPtr.Zero
            End If

            ' Checks for a Button whose text is the Var_Reminder_Button resource, passing the
            ' dialog's handle as the last argument, so a window with the same title but no such
            ' button does not count.
            If dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_Reminder_Button"), "Button", False, hwndWindowFrm.ToInt32) = System.IntPtr.Zero Then
                Return IntPtr.Zero
            End If

            Return hwndWindowFrm

        Catch ex As Exception
            ' The exception is traced and swallowed, not rethrown, so callers see the same zero
            ' handle as "not found".
            TraceHelp.FinTrace(Me.GetType.ToString, "hwndReminderWindowOpened")
        End Try

    End Function


#Region "emuneration des erreurs"

    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException. The
    ''' values run consecutively from PreInit, 74541764, to TestComplete, 74541769.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8115_PreInit_Error = 74541764
        AU7x8115_Init_Error = 74541765
        AU7x8115_InitComplete_Error = 74541766
        AU7x8115_PreTest_Error = 74541767
        AU7x8115_Test_Error = 74541768
        AU7x8115_TestComplete_Error = 74541769
    End Enum

#End Region

End Class
