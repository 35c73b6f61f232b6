' Keeps one shared Outlook automation session for the template units: it starts or attaches to an
' Outlook process in the current Windows session and keeps it in shared fields that the state,
' activation and close methods read. CreateNewApplicationByProcess launches OUTLOOK.EXE and
' attaches to the running COM object, falling back to CreateNewApplication, which creates the COM
' object directly; both set outlookApp and outlookProcess. isAppliExist records whether Outlook
' was already running when one of them ran, and Dispose closes Outlook only when it was not.
' IsApplicationAlive turns the state of those fields, the process and the COM server into one
' EnuApplicationSate value. The class also owns a shared HTML container form and a shared wait
' dialog, each created on first use and set back to Nothing when closed.
Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.Drawing.Printing
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Imports Outlook = Microsoft.Office.Interop.Outlook


Namespace My.Component

    '''<summary>
    ''' 
    ''' Classe ApplicationManager utilisée par toutes les unités templates qui utilisent Outlook
    '''  
    ''' </summary>
    Friend NotInheritable Class ApplicationManager
#Region "Propriétés"

        ''' <summary>
        ''' Shared COM handle used by nearly every method here; set by the create methods or the
        ''' Application property, and released and cleared by CloseApplication.
        ''' </summary>
        Private Shared outlookApp As Microsoft.Office.Interop.Outlook.Application

        ''' <summary>
        ''' Created on first use by InitHtmlContainer and set back to Nothing by CloseHtmlContainer.
        ''' </summary>
        Private Shared currentHtmlContainer As HtmlContainerManager

        ''' <summary>
        ''' Process matched to outlookApp by its ID; IsApplicationAlive, IsApplicationBusy, Activate
        ''' and ReduceAndMaximize read it, and GetExistingProcess can replace it or set it to
        ''' Nothing.
        ''' </summary>
        Private Shared outlookProcess As Process

        ''' <summary>
        ''' Created by the first StartWaitDialog, so later Start calls reuse the same instance until
        ''' CloseWaitDialog disposes it.
        ''' </summary>
        Private Shared pioWaitDialogManager As WaitDialogManager = Nothing
        ''' <summary>
        ''' One helper instance shared by the busy check and every foreground window switch.
        ''' </summary>
        Private Shared dialogBoxHelper As New DialogBox()
        ''' <summary>
        ''' Set to True when a create method finds an Outlook process already running in this
        ''' session; Dispose then leaves Outlook open. Nothing in this class sets it back to False.
        ''' </summary>
        Private Shared isAppliExist As Boolean = False
        ''' <summary>
        ''' Inspector window handle that Activate brings to the front when it is non-zero and
        ''' visible; IntPtr.Zero means no inspector is tracked.
        ''' </summary>
        Private Shared getActiveInspectorHandle As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' Permet de gérer les codes de retours de la méthode IsApplicationAlive
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend Enum EnuApplicationSate
            None
            ''' <summary>
            ''' Returned when outlookApp or outlookProcess is Nothing.
            ''' </summary>
            NotCreated
            ''' <summary>
            ''' Returned both when the process has ended and when ActiveExplorer can no longer be
            ''' reached through COM.
            ''' </summary>
            HasExited
            NotVisible
            ''' <summary>
            ''' Returned when a dialog is reported open or the busy check hits a COMException.
            ''' </summary>
            IsBusy
            ''' <summary>
            ''' Returned when the session has no current profile name.
            ''' </summary>
            NotConnected
            ''' <summary>
            ''' The only value for which Activate goes on to bring the stored inspector forward.
            ''' </summary>
            Ok
        End Enum
        ''' <summary>
        ''' Permet de gérer les codes d'erreurs
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Set on WindowsApplicationException.ErrorNumber by the catch block of the method with
            ''' the matching name.
            ''' </summary>
            ApplicationManager_IsApplicationAlive_Error = 74541679
            ApplicationManager_IsApplicationBusy_Error = 74541680
            ApplicationManager_CreateNewApplication_Error = 74541681
            ApplicationManager_IsPrinterExist_Error = 74541682
        End Enum

        ''' <summary>
        ''' Returns the cached Process without refreshing it; ReduceAndMaximize calls Refresh itself
        ''' before reading MainWindowHandle.
        ''' </summary>
        Friend Shared ReadOnly Property getProcess() As Process
            Get
                Return outlookProcess
            End Get
        End Property

        ''' <summary>
        ''' Setting this changes neither outlookProcess nor isAppliExist.
        ''' </summary>
        Friend Shared Property Application() As Microsoft.Office.Interop.Outlook.Application
            Get
                Return outlookApp
            End Get
            Set(ByVal value As Microsoft.Office.Interop.Outlook.Application)
                outlookApp = value
            End Set
        End Property

        ''' <summary>
        ''' Only Activate reads this handle, and it checks it is non-zero and visible before use;
        ''' the setter does no check.
        ''' </summary>
        Friend Shared Property ActiveInspectorHandle() As IntPtr
            Get
                Return getActiveInspectorHandle
            End Get
            Set(ByVal value As IntPtr)

                getActiveInspectorHandle = value
            End Set
        End Property

#End Region
        ''' <summary>
        ''' Crée une nouvelle application Outlook par Shell sur le nom d'un processus
        ''' </summary>
        ''' <param name="processName"></param>
        ''' <remarks></remarks>
        Friend Shared Sub CreateNewApplicationByProcess(ByVal processName As String)


            Dim s = New DialogBox()

            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplicationByShell")

            ' Cleared first so the polling loop below can tell whether a running COM object was
            ' found.
            outlookApp = Nothing

            Dim ProcessID As Integer = 0
            ' Sum of the matching process IDs before launch, kept so the new process can be
            ' isolated by subtraction.
            ProcessID = GetTotalProcessID(processName)
            If ProcessID <> 0 Then
                isAppliExist = True
            End If

            ' Started through the shell by file name with a maximized window; if Process.Start
            ' throws here, the exception leaves this method as is.
            Process.Start(New ProcessStartInfo() With {
                    .FileName = "OUTLOOK.EXE",
                    .WindowStyle = ProcessWindowStyle.Maximized
                    })

            ' Fixed two-second pause so the new process is listed before the IDs are summed again.
            Threading.Thread.Sleep(2000)

            ' The difference of the two sums is the new process ID: before {4000}, after {4000,
            ' 5200} gives 9200 - 4000 = 5200. A zero or negative difference falls back to the full
            ' sum, which is a real ID only when a single process matches.
            ProcessID = GetTotalProcessID(processName) - ProcessID
            If ProcessID <= 0 Then
                ProcessID = GetTotalProcessID(processName)
            End If

            ' GetProcessById throws ArgumentException when the computed ID matches no running
            ' process, for example 0.
            outlookProcess = Process.GetProcessById(ProcessID)

            'Réactive l'application Outlook
            For p As Integer = 1 To 50
                ' Up to 50 tries, 100 ms apart (about 5 s), until AppActivate accepts the process
                ' ID; if every try fails, the loop ends without raising an error.
                Try
                    AppActivate(outlookProcess.Id)
                Catch ex As Exception
                    Threading.Thread.Sleep(100)
                    Continue For
                End Try
                Exit For
            Next p
            ' Polls up to 30 times, 100 ms apart, for the registered Outlook.Application COM
            ' object.
            For p As Integer = 1 To 30

                outlookApp = CType(ApplicationManager.getActiveObject("Outlook.Application"), Microsoft.Office.Interop.Outlook.Application)
                If outlookApp IsNot Nothing Then
                    Exit For
                End If
                Threading.Thread.Sleep(100)
                'si rien on charge l'instance de outlook par le processName

            Next p
            ' If no running object appeared after about 3 s, the COM object is created directly,
            ' which also recomputes outlookProcess and isAppliExist.
            If outlookApp Is Nothing Then
                CreateNewApplication(processName)

            End If

            TraceHelp.FinTrace("ApplicationManager", "CreateNewApplicationByShell")

        End Sub
        ''' <summary>
        ''' Wraps Marshal.GetActiveObject so that any failure, including no registered running
        ''' instance, returns Nothing instead of throwing.
        ''' </summary>
        Public Shared Function getActiveObject(ByVal sAppName As String) As Object
            Try
                Return Marshal.GetActiveObject(sAppName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que les objets utilisés sont toujours valides
        ''' </summary>
        ''' <returns>Permet de récupérer le code de retour de l'état de l'application</returns>
        ''' <remarks>
        ''' </remarks>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate

            ' Checks run in order (references, process exit, COM reachability, busy, profile), and
            ' the first one that fails decides the result.
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")

            Try
                ' Or evaluates both operands; either reference being Nothing gives NotCreated
                ' before any member is read.
                If outlookApp Is Nothing Or outlookProcess Is Nothing Then
                    Return EnuApplicationSate.NotCreated
                End If

                If outlookProcess.HasExited Then
                    Trace.TraceInformation("Retour : HasExited")
                    Return EnuApplicationSate.HasExited
                End If
                ' Pour les pro qui font on fermer l'application par le mode taches!!
                If Not isStillApplication() Then
                    ' The Process object can still read as running while the COM server no longer
                    ' answers; that case is reported the same way as an ended process.
                    Trace.TraceInformation("Retour : HasExited")

                    Return EnuApplicationSate.HasExited
                End If

                ' Reached only after the exit checks, so the HasExited read inside
                ' IsApplicationBusy runs on a process that is set and still running.
                If IsApplicationBusy() Then
                    Trace.TraceInformation("Retour : IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If

                ' Reading Session goes through COM and can throw; that lands in the catch below
                ' and is rethrown wrapped.
                If outlookApp.Session.CurrentProfileName Is Nothing Then
                    Trace.TraceInformation("Retour : NotConnected")
                    Return EnuApplicationSate.NotConnected
                End If

                Trace.TraceInformation("Retour : Ok")
                Return EnuApplicationSate.Ok

            Catch ex As Exception
                ' Any failure is wrapped with this method's error code, traced and rethrown, so
                ' callers never receive a state value for an error.
                Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationAlive du module ApplicationManager", ex)
                WinAppEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error

                Trace.TraceError("Error : " & WinAppEx.ToString())

                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw WinAppEx
            End Try

        End Function

        ''' <summary>
        ''' Vérifie que l'application est disponible
        ''' </summary>
        ''' <returns>Retourne true si l'application est occupée</returns>
        ''' <remarks>
        ''' </remarks>
        Friend Shared Function IsApplicationBusy() As Boolean

            ' Busy means the dialog helper reports an open dialog while the process is still
            ' running; outlookProcess must be set, otherwise the NullReferenceException is wrapped
            ' and rethrown.
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")

            Try
                ' Récupère la fenêtre active
                If Not outlookProcess.HasExited Then
                    If dialogBoxHelper.hasDialogBoxOpened() Then
                        Trace.TraceInformation("Retour : True")
                        Return True
                    End If
                End If
                Trace.TraceInformation("Retour : False")
                Return False
            Catch comEx As COMException
                ' A COMException during the check is treated as busy rather than as an error.
                Return True
            Catch ex As Exception
                Dim mEx As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationBusy du module ApplicationManager", ex)
                mEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & mEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy")
                Throw mEx

            End Try
        End Function

        ''' <summary>
        ''' Cache l'application Outlook 
        ''' </summary>
        Friend Shared Sub HideApplication()
            ' Called by ShowHtmlContainer just before the container is shown; it only reads the
            ' explorer count when outlookApp is set.
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")

            If outlookApp IsNot Nothing Then
                Dim pioExpCount As Integer = outlookApp.Explorers.Count

            End If

            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Ferme l'application Outlook 
        ''' </summary>
        Friend Shared Sub CloseApplication(Optional ByVal jalralorError As Boolean = True)

            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")

            Try
                ' Two collect-and-wait passes let finalizers of unreachable COM wrappers run
                ' before quitting; the Finally block repeats them after the release.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                If outlookApp IsNot Nothing Then
                    ' Category and folder clean-up runs first, while the session is still logged
                    ' on, because it needs CurrentProfileName and the MAPI default store.
                    beforeCloseApplication(jalralorError)
                    'Quitte l'application si elle existe encore
                    Trace.TraceInformation("Quitte l'application si elle existe encore")

                    outlookApp.Session.Logoff()
                    ' If a profile is still current and no explorer window is left, an Inbox
                    ' explorer is added before Quit is called.
                    If outlookApp.Session.CurrentProfileName IsNot Nothing AndAlso outlookApp.Explorers.Count = 0 Then

                        outlookApp.Explorers.Add(Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)

                    End If
                    ' Once Quit has run, the wrapper is released and the field cleared, so
                    ' IsApplicationAlive then returns NotCreated.
                    outlookApp.Quit()
                    ReleaseObject(outlookApp)
                    outlookApp = Nothing
                End If

            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException, such as one from ReleaseObject, propagates; any
                ' other error is only logged as a warning, and the method still completes.
                TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
                Throw

            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub
        ''' <summary>
        ''' Needs a live Application with a current profile; otherwise it does nothing. With one, it
        ''' removes the categories named by resources category_name_3 down to category_name_1, then
        ''' lets JalralorFolderManager delete folders and clean directories.
        ''' </summary>
        Friend Shared Sub beforeCloseApplication(ByVal jalralorError As Boolean)
            Dim enimanager As New JalralorFolderManager()
            If Application.Session.CurrentProfileName IsNot Nothing Then

                For s As Integer = 3 To 1 Step -1
                    ' Remove is called only when the lookup by the resource name returned an
                    ' object.
                    If (Application.GetNamespace("MAPI").DefaultStore.Categories(CType(Resources.AuResources, ResourceManager).GetStringValue("category_name_" & s.ToString)) IsNot Nothing) Then
                        Application.GetNamespace("MAPI").DefaultStore.Categories.Remove(CType(Resources.AuResources, ResourceManager).GetStringValue("category_name_" & s.ToString))

                    End If
                Next
                ' False is passed on explicitly, while True uses the call with no argument.
                If Not jalralorError Then
                    enimanager.deleteJalralorExerciceFolders(jalralorError)
                Else
                    enimanager.deleteJalralorExerciceFolders()
                End If

                ' Directories are cleaned only after the folder deletion above has returned.
                enimanager.cleanDirectories()
            End If
        End Sub
        ''' <summary>
        ''' Décharge un objet Interop de la mémoire
        ''' </summary>
        ''' <param name="o"></param>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            TraceHelp.DebutTrace("ApplicationManager", "ReleaseObject")

            Try
                If o IsNot Nothing Then
                    ' FinalReleaseComObject receives the shared outlookApp; the argument only
                    ' decides whether the call is made.
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(outlookApp)
                End If

            Catch ex As Exception
                ' Wrapped without an ErrorNumber; CloseApplication rethrows it because it is a
                ' WindowsApplicationException.
                Dim mEx As New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
                Throw mEx

            Finally
                ' sécurité : mise a nothing si pas déjà fait
                o = Nothing
            End Try

            TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
        End Sub

        ''' <summary>
        ''' Dispose
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            ' An Outlook that was already running when a create method ran is left open; only an
            ' instance this class started is closed, with jalralorError True.
            If isAppliExist = False Then
                CloseApplication(True)
            End If
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>
        ''' Crée une nouvelle application Outlook 
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim ProcessID As Integer = 0
                ' Sum of the matching IDs before the COM object exists; a non-zero sum marks
                ' Outlook as already running.
                ProcessID = GetTotalProcessID(processName)
                If ProcessID <> 0 Then
                    isAppliExist = True
                End If

                'Création de l'application
                outlookApp = New Microsoft.Office.Interop.Outlook.ApplicationClass
                ' The new sum is a real ID only when one process matches: starting from none,
                ' {5200} gives 5200; getProc rejects any other sum and the earlier sum is used
                ' instead.
                Dim newProcessID As Integer = GetTotalProcessID(processName)
                If getProc(newProcessID) Is Nothing Then
                    newProcessID = ProcessID
                End If
                ' Throws when neither sum names a running process; the catch wraps that with this
                ' method's error code.
                outlookProcess = Process.GetProcessById(newProcessID)

                TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")

            Catch ex As Exception
                Dim mEx As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
                mEx.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error

                Trace.TraceError("Error : " & mEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")
                Throw mEx
            End Try
        End Sub


        ''' <summary>
        ''' Adds up the IDs of every process with this name on the local machine (".") in the
        ''' caller's session; 0 means none, and with exactly one match the sum is that process's ID.
        ''' Callers subtract or check the sum to get a single ID.
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            Trace.WriteLine("DEBUT function GetTotalProcessID")
            Dim totalProcessID As Integer = 0
            For Each p As Process In Array.FindAll(Process.GetProcessesByName(processName, "."), New Predicate(Of Process)(AddressOf findProcess))
                totalProcessID += p.Id
            Next
            Trace.WriteLine("FIN function GetTotalProcessID")
            Return totalProcessID

        End Function
        ''' <summary>
        ''' Keeps only processes in the same Windows session as this process, so Outlook processes
        ''' of other sessions on the machine are ignored.
        ''' </summary>
        Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
            Return pProcess.SessionId = Process.GetCurrentProcess().SessionId
        End Function

#Region "Methods"
        ''' <summary>
        ''' Private constructor, so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

        ''' <summary>
        ''' Active l'application Outlook
        ''' </summary>
        Friend Shared Sub Activate(Optional ByVal bActiveInspector As Boolean = True)
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            Try
                ' Any exception inside this Try, for example when there is no ActiveExplorer, is
                ' swallowed without a trace.
                If outlookApp IsNot Nothing Then
                    ' The main window handle is read before the explorer calls and is set as the
                    ' foreground window again after AppActivate.
                    Dim foregroundHwnd As IntPtr = getProcess.MainWindowHandle
                    'maximisation de l'application

                    outlookApp.ActiveExplorer.Display()

                    outlookApp.ActiveExplorer.Activate()

                    outlookApp.ActiveExplorer.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

                    ' On active à nouveau Outlook ( permet de le mettre en arrière plan )
                    AppActivate(outlookProcess.Id)
                    dialogBoxHelper.setForeGroundHwnd(foregroundHwnd)


                    ' The inspector is brought forward only when requested, the state is Ok and
                    ' the stored handle is non-zero and visible, so it ends above the main window.
                    If bActiveInspector = True Then
                        If IsApplicationAlive() = EnuApplicationSate.Ok Then
                            If ActiveInspectorHandle <> IntPtr.Zero AndAlso dialogBoxHelper.IsWindowVisibleHwnd(ActiveInspectorHandle) Then
                                dialogBoxHelper.setForeGroundHwnd(ActiveInspectorHandle)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try

            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Récupère le proccessus Outlook
        ''' </summary>
        ''' <returns></returns>
        Friend Shared Function GetExistingProcess(ByVal processName As String) As Process
            Dim ProcessID As Integer = 0
            TraceHelp.DebutTrace("ApplicationManager", "GetExistingProcess")
            Try
                ' Replaces outlookProcess; a sum of 0 sets it to Nothing (IsApplicationAlive then
                ' returns NotCreated), and a sum that names no process makes GetProcessById throw,
                ' which is wrapped.
                ProcessID = GetTotalProcessID(processName)
                If ProcessID > 0 Then
                    outlookProcess = System.Diagnostics.Process.GetProcessById(ProcessID)
                Else
                    outlookProcess = Nothing
                End If
                TraceHelp.FinTrace("ApplicationManager", "GetExistingProcess")
                Return outlookProcess
            Catch ex As Exception
                Dim mEx As New WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif d'Outlook", ex)

                Trace.TraceError("Error : " & mEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "GetExistingProcess")
                Throw mEx
            End Try
        End Function

        ''' <summary>
        ''' Vérifie si une imprimante est installée
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Cette information est utilisée pour la fonctionnalité "Imprimer". Si aucune imprimante n'est installée
        ''' dans l'environnement de production cela peut entrainer un comportement anormal de l'application Outlook</remarks>
        Friend Shared Function IsPrinterExist() As ReadyState

            Dim mMessageBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")

            Try

                ' A machine with no printer is not an error: the method returns
                ' ShowDialogAndGoToNextAU with a warning message from resources; otherwise it
                ' returns Ok.
                If PrinterSettings.InstalledPrinters.Count = 0 Then

                    mMessageBoxContent.Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_BA")
                    mMessageBoxContent.Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning")
                    mMessageBoxContent.Buttons = MessageBoxButtons.OK
                    mMessageBoxContent.Icon = MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")

                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, mMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : Ok")
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' Exceptions that are already wrapped pass through; any other one gets the
                ' IsPrinterExist error code.
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw
            Catch ex As Exception
                Dim mEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                mEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error

                Trace.TraceError("Error : " & mEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw mEx

            End Try

        End Function
        Private Shared Function isStillApplication() As Boolean
            Try
                ' Only whether this COM call throws matters; the returned explorer is discarded,
                ' so a Nothing explorer still counts as alive.
                outlookApp.ActiveExplorer()

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Private Shared Function getProc(ByVal procid As Integer) As System.Diagnostics.Process
            Try
                ' Returns Nothing instead of throwing when the ID matches no running process, for
                ' example a sum of several IDs.
                Return System.Diagnostics.Process.GetProcessById(procid)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
#Region "HtmlContainerManager"

        Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
            Get
                Return currentHtmlContainer
            End Get
        End Property

        Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
            ' An existing container is reused and only its caption changes; a new one is created
            ' only when none exists.
            If (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer = New HtmlContainerManager()
            End If

            currentHtmlContainer.SetCaption(formCaption)
        End Sub

        ''' <summary>
        ''' Affiche le container permettant d'obtenir une représentation visuelle Html
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")

            ' Outlook is hidden first; when InitHtmlContainer has not been called, nothing is
            ' shown.
            HideApplication()

            If Not (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer.Show()
                SetFocusHtmlContainer()
            End If

            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub

        ''' <summary>
        ''' Dispose l'instance du HtmlContainer
        ''' </summary>
        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")

            ' Close is skipped for a form that is already disposed, but Dispose runs whenever a
            ' container exists, and the field is always cleared.
            If (Not currentHtmlContainer Is Nothing) AndAlso (Not currentHtmlContainer.Form.IsDisposed) Then
                currentHtmlContainer.Close()
            End If

            If currentHtmlContainer IsNot Nothing Then
                currentHtmlContainer.Dispose()
            End If
            currentHtmlContainer = Nothing

            TraceHelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
        End Sub

        ''' <summary>
        ''' Cache le container permettant l'affichage de la représentation Html
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")

            If Not (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer.Hide()
            End If

            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

        Private Shared Sub SetFocusHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "SetFocusHtmlContainer")

            ' Guards against a missing container, a missing form or a disposed form before
            ' activating it.
            If (Not HtmlContainer Is Nothing) AndAlso (Not HtmlContainer.Form Is Nothing) AndAlso Not HtmlContainer.Form.IsDisposed Then
                HtmlContainer.Form.Activate()
            End If

            TraceHelp.FinTrace("ApplicationManager", "SetFocusHtmlContainer")

        End Sub

#End Region
        ''' <summary>
        ''' Affiche l'application Outlook 
        ''' </summary>
        Friend Shared Sub ShowApplication()

            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")

            Try
                If outlookApp IsNot Nothing Then
                    'Sélectionnner la vue par défaut dans la boite de réception 
                    'idéalement devra être à 2 volets/Message
                    If outlookApp.Explorers.Count = 0 Then
                        outlookApp.Explorers.Add(outlookApp.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal).Display()
                    End If
                    ' Activate swallows its own errors, so ReduceAndMaximize still runs; other
                    ' errors here are traced and swallowed.
                    Activate()

                    'Réduction puis maximisation de l'application 
                    ReduceAndMaximize()
                End If

            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
            Finally
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Effectue un reduction et maximisation de l'application ou fermeture de la fenetre dialog message box1
        ''' </summary>
        Private Shared Sub ReduceAndMaximize()
            TraceHelp.DebutTrace("ApplicationManager", "ReduceAndMaximize")

            Try


                ' Refresh drops the cached process details so MainWindowHandle is read fresh,
                ' after a 100 ms pause.
                getProcess.Refresh()
                System.Threading.Thread.Sleep(100)
                Dim foregroundHwnd As IntPtr = getProcess.MainWindowHandle

                ' The foreground is first set to the window that is currently in front, then to
                ' Outlook's main window.
                dialogBoxHelper.setForeGroundHwnd(dialogBoxHelper.getForegroundHwnd())
                dialogBoxHelper.setForeGroundHwnd(foregroundHwnd)
            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "ReduceAndMaximize", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ReduceAndMaximize")
        End Sub

        ''' <summary>
        ''' Démarre l'animation de la roue d'attente
        ''' </summary>
        ''' <param name="WaitState">Titre et type de veille</param>
        ''' <param name="Title">Titre de l'animation</param>
        ''' <param name="Text">Message d'attente</param>
        ''' <param name="MinimalDisplay">Temps d'affichage minimum</param>
        ''' <remarks></remarks>
        Friend Shared Sub StartWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState, ByVal Title As String, ByVal Text As String, Optional ByVal MinimalDisplay As Integer = 2000, Optional ByVal WaitToDisplay As Integer = 1000)
            'Créer la fenêtre d'attente si besoin
            If pioWaitDialogManager Is Nothing Then pioWaitDialogManager = New WaitDialogManager
            ' WaitToDisplay is passed before MinimalDisplay; the defaults are 1000 and 2000.
            pioWaitDialogManager.StartSplashScreen(WaitState, Title, Text, WaitToDisplay, MinimalDisplay)
        End Sub
        Friend Shared Sub CloseWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState)
            If Not pioWaitDialogManager Is Nothing Then
                ' The manager is disposed and cleared only when CloseSplashScreen returns True for
                ' this WaitState; otherwise it stays for later calls.
                If pioWaitDialogManager.CloseSplashScreen(WaitState) Then
                    pioWaitDialogManager.Dispose()
                    pioWaitDialogManager = Nothing
                End If
            End If
        End Sub
        Friend Shared Sub SetWaitStepCount(ByVal Count As Integer)
            ' Ignored when no wait dialog exists.
            If Not pioWaitDialogManager Is Nothing Then
                pioWaitDialogManager.SetStepCount(Count)
            End If
        End Sub
        Friend Shared Sub SetWaitState(ByVal Text As String)
            ' Ignored when no wait dialog exists, so status text sent before StartWaitDialog is
            ' lost.
            If Not pioWaitDialogManager Is Nothing Then
                pioWaitDialogManager.UpdateStatusText(Text)
            End If
        End Sub

    End Class

End Namespace
