' Starts, tracks, shows and shuts down one Outlook instance through COM interop, and manages the
' HTML container window and the wait dialog that the plugin shows around it. Shared fields hold
' the state that every method reads: the Outlook application object, its process, the container
' manager, the wait dialog and whether Outlook was already running. CreateNewApplication must run
' first, because IsApplicationAlive, Activate, ShowApplication and CloseApplication all work
' through the application and process it stores. Failures are traced, wrapped in
' WindowsApplicationException with a number from enuExceptionNumber and rethrown, though Activate,
' ShowApplication and ReduceAndMaximize trace or drop their errors and carry on.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms

Namespace My.Component

''' <summary>
''' Application manager shared module
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ApplicationManager

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions, so callers can tell which method failed;
    ''' ReleaseObject and GetExistingProcess wrap errors without setting a number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ApplicationManager_IsApplicationAlive_Error = 42506805
        ApplicationManager_IsApplicationBusy_Error = 42506806
        ApplicationManager_CreateNewApplication_Error = 42506807
        ApplicationManager_IsPrinterExist_Error = 42506808
    End Enum

    ''' <summary>
    ''' Outlook interop application
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared outlookApp As Microsoft.Office.Interop.Outlook.Application

    ''' <summary>
    ''' html container manager to instancied
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared htmlContainerManager As HtmlContainerManager

    ''' <summary>
    ''' application process instance
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared outlookProcess As Process

    ''' <summary>
    ''' instance unique de la WaitDialog
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pioWaitDialogManager As WaitDialogManager = Nothing

    ''' <summary>
    ''' Instance of Dialogbox class
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared dialogBox As New DialogBox()

    ''' <summary>
    ''' Set to True by CreateNewApplication when a matching process was already running in this
    ''' session before the new client was created; nothing here sets it back to False. Dispose reads
    ''' it to decide whether to shut Outlook down.
    ''' </summary>
    Private Shared isAppliExist As Boolean = False

    ''' <summary>
    ''' Retun Outlook Application 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property Application As Microsoft.Office.Interop.Outlook.Application
        Get
            Return outlookApp
        End Get
    End Property

    ''' <summary>
    ''' Return outlook process instanced by the module
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Attention, this property is not reliable.
    ''' To manage the active process, use : 
    '''     <c>GetExistingProcess(processName)</c></remarks>
    Friend Shared ReadOnly Property getProcess As Process
        Get
            Return outlookProcess
        End Get
    End Property

    ''' <summary>
    ''' Defines an active inspector HWND, to put this inspector in the foreground.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared getActiveInspectorHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Window handle of the inspector to bring forward. Activate uses it only when it is not
    ''' IntPtr.Zero and the window is still visible.
    ''' </summary>
    Friend Shared Property ActiveInspectorHandle As IntPtr
        Get
            Return getActiveInspectorHandle
        End Get
        Set(ByVal value As IntPtr)
            getActiveInspectorHandle = value
        End Set
    End Property

    ''' <summary>
    ''' States returned by IsApplicationAlive; the checks there run in a fixed order, and the first
    ''' one that matches decides the result.
    ''' </summary>
    Friend Enum EnuApplicationSate
        None = 0
        NotCreated = 1
        HasExited = 2
        NotVisible = 3
        IsBusy = 4
        NotConnected = 5
        Ok = 6
    End Enum

    ''' <summary>
    ''' Checks in order: missing application or process, process exited, COM object unreachable,
    ''' dialog open, no profile logged on. For example, a running process with a modal dialog open
    ''' returns IsBusy and never reaches the profile check. Any other exception is wrapped with
    ''' error number 42506805.
    ''' </summary>
    Friend Shared Function IsApplicationAlive() As EnuApplicationSate
        TraceHelp.DebutTrace(TraceHelp.componentName, "IsApplicationAlive")

        Try

            ' Both sides are plain Nothing tests, so the non-short-circuit Or cannot throw here.
            If outlookApp Is Nothing Or outlookProcess Is Nothing Then

                Return EnuApplicationSate.NotCreated

            ElseIf outlookProcess.HasExited Then

                Trace.TraceInformation("Retour : HasExited")
                Return EnuApplicationSate.HasExited

            ElseIf Not isStillApplication() Then

                Trace.TraceInformation("Retour : HasExited")
                Return EnuApplicationSate.HasExited

            ElseIf IsApplicationBusy() Then

                Trace.TraceInformation("Retour : IsBusy")
                Return EnuApplicationSate.IsBusy

            ElseIf outlookApp.Session.CurrentProfileName Is Nothing Then
                Trace.TraceInformation("Retour : NotConnected")
                Return EnuApplicationSate.NotConnected

            Else
                Trace.TraceInformation("Retour : Ok")
                Return EnuApplicationSate.Ok
            End If

        Catch ex As Exception
            ' Create exception
            Dim WExceptionThrow As New WindowsApplicationException( _
                "Une erreur est survenue lors du IsApplicationAlive du module ApplicationManager", ex)
            WExceptionThrow.ErrorNumber = _
            enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error

            ' Trace exception
            Trace.TraceError("Error : " & WExceptionThrow.ToString)

            TraceHelp.FinTrace(TraceHelp.componentName, "IsApplicationAlive")

            ' Throw exception
            Throw WExceptionThrow
        End Try
    End Function

    ''' <summary>
    ''' Called from IsApplicationAlive only after outlookProcess has been checked for Nothing and
    ''' HasExited, so those checks do not need repeating there.
    ''' </summary>
    Friend Shared Function IsApplicationBusy() As Boolean
        TraceHelp.DebutTrace(TraceHelp.componentName, "IsApplicationBusy")

        Try

            If Not outlookProcess.HasExited AndAlso dialogBox.hasDialogBoxOpened Then
                Trace.TraceInformation("Retour : True")
                Return True
            End If

            Trace.TraceInformation("Retour : False")
            Return False

        Catch e As Runtime.InteropServices.COMException
            Return True

        Catch ex As Exception
            ' Create exception
            Dim WExceptionThrow As New WindowsApplicationException( _
                "Une erreur est survenue lors du IsApplicationBusy du module ApplicationManager", ex)
            WExceptionThrow.ErrorNumber = _
            enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error

            ' Trace exception
            Trace.TraceError("Error : " & WExceptionThrow.ToString)

            TraceHelp.FinTrace(TraceHelp.componentName, "IsApplicationBusy")

            ' Throw exception
            Throw WExceptionThrow
        End Try
    End Function


#Region "CLOSE APPLICATION"

    ''' <summary>
    ''' hide the application
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub HideApplication()

        ' Only traces: when an application exists, the explorer count is read, but nothing is
        ' hidden.
        TraceHelp.DebutTrace(TraceHelp.componentName, "HideApplication")

        If Not outlookApp Is Nothing Then

            If outlookApp.Explorers.Count > 0 Then
            End If

        End If

        TraceHelp.FinTrace(TraceHelp.componentName, "HideApplication")
    End Sub

    ''' <summary>
    ''' close output interop application
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub CloseApplication()
        TraceHelp.DebutTrace(TraceHelp.componentName, "CloseApplication")

        ' Collecting twice with a wait for finalizers after each run lets runtime callable
        ' wrappers held by unreachable objects be finalized and released, so Outlook is not kept
        ' alive by stray COM references.
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Not outlookApp Is Nothing Then

                ' Runs while the session is still logged on, because it does its cleanup only when
                ' a profile name is present.
                beforeCloseApplication()

                Trace.TraceInformation("Quitte l'application si elle existe encore")
                outlookApp.Session.Logoff()

                ' spawn explorer if possible (basicly fix for beta while migrating to RTM)
                If outlookApp.Session.CurrentProfileName IsNot Nothing AndAlso outlookApp.Explorers.Count = 0 Then
                    outlookApp.Explorers.Add(Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                End If

                outlookApp.Quit()
                ReleaseObject(outlookApp)

                ' Clearing the field makes IsApplicationAlive report NotCreated afterwards.
                outlookApp = Nothing
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(TraceHelp.componentName, "CloseApplication")
            Throw
        Catch e As Exception
            TraceHelp.FinTrace(TraceHelp.componentName, "CloseApplication")
            Trace.TraceWarning("Error : " & e.Message)
        Finally
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

        TraceHelp.FinTrace(TraceHelp.componentName, "CloseApplication")
    End Sub

    ''' <summary>
    ''' Does nothing when no profile is logged on. Otherwise it removes up to three categories from
    ''' the default store, then hands folder and directory cleanup to JalralorFolderManager.
    ''' </summary>
    Friend Shared Sub beforeCloseApplication()
        Dim _jalralorFolderManager As New JalralorFolderManager()

        If Application.Session.CurrentProfileName IsNot Nothing Then
            ' Counts down 3, 2, 1: each pass looks up the resource string "category_name_" plus
            ' the counter and removes that category only when the store has it.
            Dim i As Integer = 3
            Do
                If Not Application.GetNamespace("MAPI").DefaultStore.Categories(Resources.AuResources.GetStringValue("category_name_" & i.ToString())) Is Nothing Then
                    Application.GetNamespace("MAPI").DefaultStore.Categories.Remove(Resources.AuResources.GetStringValue("category_name_" & i.ToString()))
                End If
                i -= 1
            Loop While i >= 1

            _jalralorFolderManager.deleteJalralorExerciceFolders()
            _jalralorFolderManager.cleanDirectories()
        End If

    End Sub
#End Region

#Region "KILL APPLICATION"

    ''' <summary>
    ''' Release interop object
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ReleaseObject(ByVal o As Object)
        TraceHelp.DebutTrace(TraceHelp.componentName, "ReleaseObject")
        Try

            If Not o Is Nothing Then
                ' FinalReleaseComObject drops the wrapper's reference count to zero in one call,
                ' whatever the count was.
                Runtime.InteropServices.Marshal.FinalReleaseComObject(outlookApp)
            End If

        Catch ex As Exception
            Dim WExceptionThrow As _
            New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)

            ' Trace exception
            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(TraceHelp.componentName, "ReleaseObject")

            Throw WExceptionThrow

        Finally
            o = Nothing
        End Try

        TraceHelp.FinTrace(TraceHelp.componentName, "ReleaseObject")
    End Sub

    ''' <summary>
    ''' Manage weird restart problem
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub Dispose()
        TraceHelp.DebutTrace(TraceHelp.componentName, "Dispose")

        ' Closes Outlook only when it was not already running before CreateNewApplication, so an
        ' instance that existed beforehand is left open.
        If Not isAppliExist Then
            ApplicationManager.CloseApplication()
        End If

        TraceHelp.FinTrace(TraceHelp.componentName, "Dispose")
    End Sub

    ''' <summary>
    ''' Create a new interop application and manage errors
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub CreateNewApplication(ByVal processName As String)
        TraceHelp.DebutTrace(TraceHelp.componentName, "CreateNewApplication")

        Try
            Dim processID As Integer
            'Recupère l'Id du processus s'il existe déjà ,Création de la nouvelle instance de l'outlook,Recupère l'ID du nouveau processus de l'outlook

            Dim totalInitialProcessID As Integer = 0
            ' Returns 0 when no process of that name runs in this session; a nonzero value means
            ' Outlook existed before this call.
            totalInitialProcessID = GetTotalProcessID(processName)

            If (totalInitialProcessID <> 0) Then
                isAppliExist = True
            End If

            ' Creates the COM client; the process behind it is found afterwards by name, not from
            ' this object.
            outlookApp = New Microsoft.Office.Interop.Outlook.ApplicationClass()

            ' After the client is created the Id is taken again. If no process is running with
            ' that Id, the Id taken before creation is used instead.
            processID = GetTotalProcessID(processName)
            ' getProc returns Nothing for an Id with no running process, and the Id found before
            ' creation is used instead.
            If getProc(processID) Is Nothing Then
                processID = totalInitialProcessID
            End If

            ' Throws when the chosen Id has no running process; the error is wrapped with number
            ' 42506807.
            outlookProcess = Process.GetProcessById(processID)

            TraceHelp.FinTrace(TraceHelp.componentName, "CreateNewApplication")
        Catch ex As Exception
            ' Create exception
            Dim WExceptionThrow As New WindowsApplicationException( _
                "Une erreur est survenue durant l'initialisation de l'application interactive", ex)
            WExceptionThrow.ErrorNumber = _
            enuExceptionNumber.ApplicationManager_CreateNewApplication_Error

            ' Trace exception
            Trace.TraceError("Error : " & WExceptionThrow.ToString)

            TraceHelp.FinTrace(TraceHelp.componentName, "CreateNewApplication")

            ' Throw exception
            Throw WExceptionThrow
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Id of the first process with this name in the current session. With one
    ''' process (Id 1200) it returns 1200, with none it returns 0, and with two (1200 and 3400) it
    ''' returns the Id of the first one found.
    ''' </summary>
    Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
        Trace.WriteLine("DEBUT function GetTotalProcessID")

        Dim arrProcess() As Process
        Dim arrFindProcess() As Process
        Dim processId As Integer = 0

        arrProcess = Process.GetProcessesByName(processName, ".")
        ' Keeps only processes whose session matches the current process, so instances in other
        ' logon sessions are ignored.
        arrFindProcess = Array.FindAll(Of Process)(arrProcess, AddressOf findProcess)

        For Each proc As Process In arrFindProcess
            processId = proc.Id
            Exit For
        Next

        Trace.WriteLine("FIN function GetTotalProcessID")

        Return processId
    End Function

    ''' <summary>
    ''' Predicate for Array.FindAll: compares the process session with the session of the running
    ''' process.
    ''' </summary>
    Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
        Return pProcess.SessionId = Process.GetCurrentProcess().SessionId
    End Function

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region "WORK WITH APPLICATION"

    ''' <summary>
    ''' active output interop application
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub Activate(Optional ByVal bActiveInspector As Boolean = True)
        TraceHelp.DebutTrace(TraceHelp.componentName, "Activate")

        Try

            If outlookApp IsNot Nothing Then

                ' The main window handle is read before the explorer is shown, and brought to the
                ' foreground after AppActivate.
                Dim foregroundHwnd As IntPtr = ApplicationManager.getProcess.MainWindowHandle

                outlookApp.ActiveExplorer.Display()
                outlookApp.ActiveExplorer.Activate()

                outlookApp.ActiveExplorer.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
                ' Activates by process Id, so outlookProcess must be set; if it is Nothing, the
                ' error is swallowed by the empty Catch.
                AppActivate(outlookProcess.Id)

                dialogBox.setForeGroundHwnd(foregroundHwnd)

                ' The inspector goes in front of the main window only when the application state
                ' is Ok and the stored handle points to a window that is still visible.
                If bActiveInspector Then

                    ' Active the inspector
                    If IsApplicationAlive() = EnuApplicationSate.Ok AndAlso _
                        ApplicationManager.ActiveInspectorHandle() <> IntPtr.Zero AndAlso _
                        dialogBox.IsWindowVisibleHwnd(ApplicationManager.ActiveInspectorHandle()) Then

                        dialogBox.setForeGroundHwnd(ApplicationManager.ActiveInspectorHandle())

                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        TraceHelp.FinTrace(TraceHelp.componentName, "Activate")
    End Sub

    ''' <summary>
    ''' Get an Process for a given process name.
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <remarks></remarks>
    Friend Shared Function GetExistingProcess(ByVal processName As String) As Process
        Dim processID As Integer = 0
        TraceHelp.DebutTrace(TraceHelp.componentName, "GetExistingProcess")
        Try

            processID = GetTotalProcessID(processName)

            ' Replaces the shared outlookProcess as a side effect, and sets it to Nothing when no
            ' process is found. If that Id is no longer a running process, GetProcessById throws
            ' and the error is wrapped.
            If processID > 0 Then
                outlookProcess = Process.GetProcessById(processID)
            Else
                outlookProcess = Nothing
            End If

            TraceHelp.FinTrace(TraceHelp.componentName, "GetExistingProcess")

            Return outlookProcess

        Catch ex As Exception
            Dim WExceptionThrow As New _
            WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif d'Outlook", ex)

            ' Trace exception
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            TraceHelp.FinTrace(TraceHelp.componentName, "GetExistingProcess")

            Throw WExceptionThrow

        End Try

    End Function

    ''' <summary>
    ''' Returns a ReadyState: with zero installed printers it carries a warning message box and asks
    ''' to show it and go to the next unit; otherwise it returns Ok. A WindowsApplicationException
    ''' is rethrown as is, and any other error is wrapped with number 42506808.
    ''' </summary>
    Friend Shared Function IsPrinterExist() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim MsgBxContent As New MessageBoxContent()

        TraceHelp.DebutTrace(TraceHelp.componentName, "IsPrinterExist")

        Try
            ' Add more condition if required. All condition will return a new ReadyState

            If Drawing.Printing.PrinterSettings.InstalledPrinters.Count = 0 Then

                With MsgBxContent
                    .Message = Resources.AuResources.GetStringValue("General_Message_BA")
                    .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                Return _
                    New Client.Plugin.Base.AssignedUnit.ReadyState( _
                        Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, _
                        MsgBxContent _
                    )

            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(TraceHelp.componentName, "IsPrinterExist")
            ' Be Ok
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(TraceHelp.componentName, "IsPrinterExist")
            Throw
        Catch ex As Exception
            Dim WExceptionThrow As _
            New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error

            ' Trace exception
            Trace.TraceError("Error : " & WExceptionThrow.ToString)

            TraceHelp.FinTrace(TraceHelp.componentName, "IsPrinterExist")
            Throw WExceptionThrow

        End Try
    End Function

    ''' <summary>
    ''' Returns False only when calling ActiveExplorer throws; a call that returns Nothing, because
    ''' no explorer is open, still counts as a live application.
    ''' </summary>
    Private Shared Function isStillApplication() As Boolean

        ' Check if this object was disposed or NULL
        Dim currentExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing

        Try
            currentExplorer = outlookApp.ActiveExplorer()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the exception from GetProcessById for an Id with no running process into Nothing, so
    ''' the caller can test the result.
    ''' </summary>
    Private Shared Function getProc(ByVal procid As Integer) As Process
        Try
            Return Process.GetProcessById(procid)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "WORK WITH HTML CONTAINER"

    ''' <summary>
    ''' Get Html container manager
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
        Get
            Return htmlContainerManager
        End Get
    End Property

    ''' <summary>
    ''' initialize html container
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
        ' The manager is created on the first call and reused after that; the caption is set on
        ' every call.
        If htmlContainerManager Is Nothing Then
            htmlContainerManager = New HtmlContainerManager()
        End If
        htmlContainerManager.SetCaption(formCaption)
    End Sub

    ''' <summary>
    ''' Show html container
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub ShowHtmlContainer()
        TraceHelp.DebutTrace(TraceHelp.componentName, "ShowHtmlContainer")

        ' HideApplication runs first; the container is then shown and given focus only if
        ' InitHtmlContainer has created it.
        HideApplication()
        If htmlContainerManager IsNot Nothing Then
            htmlContainerManager.Show()
            SetFocusHtmlContainer()
        End If

        TraceHelp.FinTrace(TraceHelp.componentName, "ShowHtmlContainer")
    End Sub

    ''' <summary>
    ''' Close html container
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub CloseHtmlContainer()
        TraceHelp.DebutTrace(TraceHelp.componentName, "CloseHtmlContainer")

        If htmlContainerManager IsNot Nothing Then
            ' Close is skipped when the form is already disposed, but Dispose always runs, and the
            ' field is cleared so the next InitHtmlContainer builds a new manager.
            If Not htmlContainerManager.Form.IsDisposed Then
                htmlContainerManager.Close()
            End If

            htmlContainerManager.Dispose()
        End If

        htmlContainerManager = Nothing

        TraceHelp.FinTrace(TraceHelp.componentName, "CloseHtmlContainer")
    End Sub

    ''' <summary>
    ''' Hide html container
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub HideHtmlContainer()
        TraceHelp.DebutTrace(TraceHelp.componentName, "HideHtmlContainer")

        If htmlContainerManager IsNot Nothing Then
            htmlContainerManager.Hide()
        End If

        TraceHelp.FinTrace(TraceHelp.componentName, "HideHtmlContainer")
    End Sub

    ''' <summary>
    ''' Set focus on the html container
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub SetFocusHtmlContainer()
        TraceHelp.DebutTrace(TraceHelp.componentName, "SetFocusHtmlContainer")

        ' Every level is checked, because the container, its form or the form's disposed state may
        ' differ after CloseHtmlContainer or a user closing the window.
        If HtmlContainer IsNot Nothing Then
            If HtmlContainer.Form IsNot Nothing Then
                If Not HtmlContainer.Form.IsDisposed Then
                    HtmlContainer.Form.Activate()
                End If
            End If
        End If

        TraceHelp.FinTrace(TraceHelp.componentName, "SetFocusHtmlContainer")
    End Sub

    ''' <summary>
    ''' Shows the app and bring it to front.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub ShowApplication()
        Dim newExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        TraceHelp.DebutTrace(TraceHelp.componentName, "ShowApplication")

        Try
            If Not outlookApp Is Nothing Then

                ' Create an explorer if one doesn't exist

                If outlookApp.Explorers.Count = 0 Then
                    newExplorer = _
                                outlookApp.Explorers.Add(outlookApp.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts), _
                                Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)

                    newExplorer.Display()

                End If

                Activate()

                ReduceAndMaximize()


            End If

        Catch ex As Exception
            ' Errors are traced, not rethrown, so a failure to show Outlook does not stop the
            ' caller.
            TraceHelp.FinTrace(TraceHelp.componentName, "ShowApplication", "error : " & ex.ToString)
        Finally
            newExplorer = Nothing
        End Try
  
        TraceHelp.FinTrace(TraceHelp.componentName, "ShowApplication")
    End Sub

    ''' <summary>
    ''' Réduction puis maximisation de l'application
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub ReduceAndMaximize()
        TraceHelp.DebutTrace(TraceHelp.componentName, "ReduceAndMaximize")

        Try
            ' Refresh discards cached process data so MainWindowHandle is read again. The short
            ' sleep gives a window that has just opened time to get a handle.
            getProcess.Refresh()
            System.Threading.Thread.Sleep(100)

            Dim foregroundHwnd As IntPtr = ApplicationManager.getProcess.MainWindowHandle

            ' Sets the current foreground window to the foreground, then the Outlook main window.
            dialogBox.setForeGroundHwnd(dialogBox.getForegroundHwnd)
            dialogBox.setForeGroundHwnd(foregroundHwnd)
        Catch ex As Exception
            TraceHelp.FinTrace(TraceHelp.componentName, "ReduceAndMaximize", "error : " & ex.ToString)
        End Try

        TraceHelp.FinTrace(TraceHelp.componentName, "ReduceAndMaximize")
    End Sub

#End Region

#Region "WORK WITH WAIT DIALOG"

    ''' <summary>
    ''' start pio wait dialog
    ''' </summary>
    ''' <param name="WaitState"></param>
    ''' <param name="Title"></param>
    ''' <param name="Text"></param>
    ''' <param name="MinimalDisplay"></param>
    ''' <param name="WaitToDisplay"></param>
    ''' <remarks></remarks>
    Friend Shared Sub StartWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState, ByVal Title As String, ByVal Text As String, Optional ByVal MinimalDisplay As Integer = 2000, Optional ByVal WaitToDisplay As Integer = 1000)
        ' Create the wait dialog if needed
        If pioWaitDialogManager Is Nothing Then
            ' Created lazily and shared by every later wait-dialog call until CloseWaitDialog
            ' releases it.
            pioWaitDialogManager = New WaitDialogManager()
        End If
        ' WaitToDisplay is passed before MinimalDisplay, the reverse of this method's parameter
        ' order; the defaults are 2000 for MinimalDisplay and 1000 for WaitToDisplay.
        pioWaitDialogManager.StartSplashScreen(WaitState, Title, Text, WaitToDisplay, MinimalDisplay)
    End Sub

    ''' <summary>
    ''' close pio wait dialog
    ''' </summary>
    ''' <param name="WaitState"></param>
    ''' <remarks></remarks>
    Friend Shared Sub CloseWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState)
        ' Close and release the dialog
        If pioWaitDialogManager IsNot Nothing AndAlso pioWaitDialogManager.CloseSplashScreen(WaitState) Then
            ' Disposed and cleared only when CloseSplashScreen returns True for this state;
            ' otherwise the dialog stays for later calls.
            pioWaitDialogManager.Dispose()
            pioWaitDialogManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Set the number of step for the wait dialog
    ''' </summary>
    ''' <param name="Count"></param>
    ''' <remarks></remarks>
    Friend Shared Sub SetWaitStepCount(ByVal Count As Integer)
        ' Does nothing when no wait dialog is open, so it can be called in any order relative to
        ' StartWaitDialog.
        If pioWaitDialogManager IsNot Nothing Then
            pioWaitDialogManager.SetStepCount(Count)
        End If
    End Sub

    ''' <summary>
    ''' Show a text in the dialog
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <remarks></remarks>
    Friend Shared Sub SetWaitState(ByVal Text As String)
        ' Like SetWaitStepCount, this does nothing when no dialog exists, and the text is dropped.
        If pioWaitDialogManager IsNot Nothing Then
            pioWaitDialogManager.UpdateStatusText(Text)
        End If
    End Sub

#End Region

End Class

End Namespace
