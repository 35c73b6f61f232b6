Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint

Namespace My.Component

''' <summary>
''' Gestionnaire partagé de l'application PowerPoint, du conteneur HTML et de la WaitDialog.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ApplicationManager

    ''' <summary>
    ''' Each value is set as ErrorNumber on the exception thrown by the matching method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each code is set as ErrorNumber by one method of this class. The codes continue the
        ''' numbering used by the assigned units. A new entry must take a value not already used, or
        ''' two errors could no longer be told apart.
        ''' </summary>
        ApplicationManager_IsApplicationAlive_Error = 74532308
        ApplicationManager_IsApplicationBusy_Error = 74532309
        ApplicationManager_CreateNewApplication_Error = 74532310
        ''' <summary>
        ''' Shared by deleteJALRALORTempFile and deleteAllFilesAndFolders, so this number alone does
        ''' not tell which of the two failed; the message, which includes the folder, does.
        ''' </summary>
        ApplicationManager_DeleteFiles_Error = 74532311
    End Enum

    ''' <summary>
    ''' IsApplicationAlive returns every value except None and NotVisible.
    ''' </summary>
    Friend Enum EnuApplicationSate
        ''' <summary>
        ''' None is 0, the default of an unassigned variable of this type. IsApplicationAlive
        ''' returns only NotCreated, HasExited, IsBusy or Ok, so NotVisible and NotConnected do not
        ''' come from it.
        ''' </summary>
        None = 0
        NotCreated = 1
        HasExited = 2
        NotVisible = 3
        IsBusy = 4
        NotConnected = 5
        Ok = 6
    End Enum

    ''' <summary>
    ''' RPC_E_CALL_REJECTED / RPC_E_SERVERCALL_RETRYLATER : PowerPoint refuse les appels tant
    ''' qu'une boîte de dialogue modale est ouverte.
    ''' </summary>
    Private Const RPC_E_CALL_REJECTED As Integer = &H80010001
    ''' <summary>
    ''' Without a suffix these hex literals become negative Integers, the same signed form that
    ''' COMException.ErrorCode carries, so the equality tests in IsApplicationBusy match.
    ''' </summary>
    Private Const RPC_E_SERVERCALL_RETRYLATER As Integer = &H8001010A

    ''' <summary>
    ''' One PowerPoint instance for the whole component. Every Shared method reads or replaces this
    ''' same reference, and QuitApplication and Dispose clear it.
    ''' </summary>
    Private Shared powerpointApp As PowerPointInterop.Application
    ''' <summary>
    ''' Nothing until InitHtmlContainer runs and again after CloseHtmlContainer.
    ''' </summary>
    Private Shared htmlContainerManager As HtmlContainerManager
    ''' <summary>
    ''' Set with powerpointApp. IsApplicationAlive needs both to be non-Nothing before it reports
    ''' anything but NotCreated.
    ''' </summary>
    Private Shared powerpointProcess As Process
    ''' <summary>
    ''' Created on demand by StartWaitDialog and cleared only when CloseWaitDialog sees
    ''' CloseSplashScreen return True.
    ''' </summary>
    Private Shared pioWaitDialogManager As WaitDialogManager = Nothing

    ''' <summary>
    ''' True when PowerPoint was already running before this component created its instance: Dispose
    ''' then leaves it to the user.
    ''' </summary>
    Private Shared isAppliExist As Boolean = False

    ''' <summary>
    ''' All members are Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Application PowerPoint
    ''' </summary>
    Friend Shared ReadOnly Property Application As PowerPointInterop.Application
        Get
            ' Nothing before CreateNewApplication or CreateNewApplicationByProcess succeeds, and
            ' again after QuitApplication or Dispose.
            Return powerpointApp
        End Get
    End Property

    ''' <summary>
    ''' Processus de l'application (voir GetExistingProcess)
    ''' </summary>
    Friend Shared ReadOnly Property getProcess As Process
        Get
            ' Can be Nothing even while Application is set, when no process of the given name was
            ' found.
            Return powerpointProcess
        End Get
    End Property

    ''' <summary>
    ''' Checks run from cheapest to costliest and stop at the first that fails. Each later check
    ''' relies on the earlier ones: HasExited is read only once the process is known not to be
    ''' Nothing.
    ''' </summary>
    Friend Shared Function IsApplicationAlive() As EnuApplicationSate
        Tools.Tracehelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
        Try
            If powerpointApp Is Nothing OrElse powerpointProcess Is Nothing Then
                Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                Return EnuApplicationSate.NotCreated
            ElseIf powerpointProcess.HasExited Then
                Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                Return EnuApplicationSate.HasExited
            ElseIf IsApplicationBusy() Then
                Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                Return EnuApplicationSate.IsBusy
            End If
            Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationAlive", "Ok")
            Return EnuApplicationSate.Ok
        Catch ex As Exception
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationAlive du module ApplicationManager", ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationAlive")
            Throw WExceptionThrow
        End Try
    End Function

    ''' <summary>
    ''' PowerPoint est occupé quand il refuse un appel (boîte de dialogue modale ouverte).
    ''' </summary>
    Friend Shared Function IsApplicationBusy() As Boolean
        ' With no application or a dead process, it answers False rather than True, so
        ' IsApplicationAlive's earlier checks decide those cases.
        Tools.Tracehelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
        Try
            If powerpointApp Is Nothing OrElse powerpointProcess Is Nothing OrElse powerpointProcess.HasExited Then
                Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
                Return False
            End If
            ' Reading Visible is the probe. Only whether the COM call goes through matters; the
            ' value read plays no part in the answer.
            Dim visible As MsoTriState = powerpointApp.Visible
            Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
            Return False
        Catch e As COMException When e.ErrorCode = RPC_E_CALL_REJECTED OrElse e.ErrorCode = RPC_E_SERVERCALL_RETRYLATER
            Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
            Return True
        Catch ex As Exception
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationBusy du module ApplicationManager", ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "IsApplicationBusy")
            Throw WExceptionThrow
        End Try
    End Function

#Region "CREATE / CLOSE APPLICATION"

    ''' <summary>
    ''' Crée une nouvelle instance de PowerPoint et retrouve son processus.
    ''' </summary>
    Friend Shared Sub CreateNewApplication(ByVal processName As String)
        Tools.Tracehelp.DebutTrace("ApplicationManager", "CreateNewApplication")
        Try
            ' Snapshot taken before the instance is created, so the new process can be told apart
            ' afterwards. Any process of that name already running marks PowerPoint as
            ' pre-existing, and Dispose then skips QuitApplication.
            Dim before As Process() = Process.GetProcessesByName(processName)
            If before.Length > 0 Then
                isAppliExist = True
            End If
            powerpointApp = New PowerPointInterop.ApplicationClass()
            ' The new process is the one of that name that was not running before.
            powerpointProcess = Nothing
            ' Example: before holds ids {100}, after holds {100, 240}; 240 is kept. If several new
            ' ids appear, the last one enumerated wins.
            For Each proc As Process In Process.GetProcessesByName(processName)
                If Not before.Any(Function(p) p.Id = proc.Id) Then powerpointProcess = proc
            Next
            ' When no new id shows up, powerpointProcess is Nothing here, so GetExistingProcess
            ' falls back to the first process of that name.
            If powerpointProcess Is Nothing Then GetExistingProcess(processName)
            Tools.Tracehelp.FinTrace("ApplicationManager", "CreateNewApplication")
        Catch ex As Exception
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "CreateNewApplication")
            Throw WExceptionThrow
        End Try
    End Sub

    ''' <summary>
    ''' Se raccroche à un PowerPoint déjà lancé (pré-lancé par son processus) : True quand une
    ''' instance active a été trouvée, False sinon.
    ''' </summary>
    Friend Shared Function CreateNewApplicationByProcess(ByVal processName As String) As Boolean
        ' Runs outside any Try, so an exception from CType or GetExistingProcess reaches the
        ' caller unwrapped.
        Tools.Tracehelp.DebutTrace("ApplicationManager", "CreateNewApplicationByProcess")
        Dim app As PowerPointInterop.Application = CType(getActiveObject("PowerPoint.Application"), PowerPointInterop.Application)
        ' OrElse skips GetExistingProcess when no active object exists. When the object exists but
        ' no process is found, False is returned, yet GetExistingProcess has already reset
        ' powerpointProcess.
        If app Is Nothing OrElse GetExistingProcess(processName) Is Nothing Then
            Tools.Tracehelp.FinTrace("ApplicationManager", "CreateNewApplicationByProcess", "False")
            Return False
        End If
        powerpointApp = app
        ' Attaching to a running instance counts as pre-existing, so Dispose will not quit it.
        isAppliExist = True
        Tools.Tracehelp.FinTrace("ApplicationManager", "CreateNewApplicationByProcess", "True")
        Return True
    End Function

    Public Shared Function getActiveObject(ByVal sAppName As String) As Object
        Try
            ' Marshal.GetActiveObject throws when no instance is registered in the running
            ' object table. Callers receive Nothing in that case.
            Return Marshal.GetActiveObject(sAppName)
        Catch ex As Exception
            ' Every exception, not only a missing registration, becomes Nothing here.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrouve le processus actif de ce nom (Nothing s'il n'y en a pas).
    ''' </summary>
    Friend Shared Function GetExistingProcess(ByVal processName As String) As Process
        Tools.Tracehelp.DebutTrace("ApplicationManager", "GetExistingProcess")
        Try
            Dim processes As Process() = Process.GetProcessesByName(processName)
            ' The process of the instance in use is kept when it is still running.
            If powerpointProcess Is Nothing OrElse powerpointProcess.HasExited OrElse Not processes.Any(Function(p) p.Id = powerpointProcess.Id) Then
                powerpointProcess = processes.FirstOrDefault()
            End If
            Tools.Tracehelp.FinTrace("ApplicationManager", "GetExistingProcess")
            Return powerpointProcess
        Catch ex As Exception
            ' Unlike the other wrappers in this class, no ErrorNumber is assigned here.
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif de PowerPoint", ex)
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "GetExistingProcess")
            Throw WExceptionThrow
        End Try
    End Function

    ''' <summary>
    ''' Ferme PowerPoint (ses présentations sans les enregistrer).
    ''' </summary>
    Friend Shared Sub QuitApplication()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "QuitApplication")
        Try
            If powerpointApp IsNot Nothing Then
                ' Closing a presentation shrinks the collection, so the loop runs from the highest
                ' index down. With Count 3 it closes 3, then 2, then 1, and no index is skipped.
                For i As Integer = powerpointApp.Presentations.Count To 1 Step -1
                    ' Marking the presentation as saved lets Close discard changes without a save
                    ' prompt.
                    powerpointApp.Presentations(i).Saved = MsoTriState.msoTrue
                    powerpointApp.Presentations(i).Close()
                Next
                powerpointApp.Quit()
            End If
        Catch ex As Exception
            ' Failures are only traced as warnings. The Finally still clears all three fields, so
            ' the manager always ends up in the NotCreated state.
            Trace.TraceWarning("Error : " & ex.Message)
        Finally
            powerpointApp = Nothing
            powerpointProcess = Nothing
            isAppliExist = False
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "QuitApplication")
    End Sub

    ''' <summary>
    ''' Libère le composant : PowerPoint (s'il a été lancé par le composant), le conteneur HTML et
    ''' la WaitDialog.
    ''' </summary>
    Friend Shared Sub Dispose()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "Dispose")
        ' The HTML container and the wait dialog are released first, whether or not PowerPoint is
        ' quit.
        CloseHtmlContainer()
        CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        ' Quits only an instance this component started. A pre-existing one stays open, and only
        ' its references are dropped by the assignments below.
        If Not isAppliExist Then
            QuitApplication()
        End If
        powerpointApp = Nothing
        powerpointProcess = Nothing
        isAppliExist = False
        Tools.Tracehelp.FinTrace("ApplicationManager", "Dispose")
    End Sub

#End Region

#Region "WORK WITH APPLICATION"

    ''' <summary>
    ''' Active PowerPoint ; bActiveWindow active aussi sa fenêtre de présentation.
    ''' </summary>
    Friend Shared Sub Activate(Optional ByVal bActiveWindow As Boolean = True)
        Tools.Tracehelp.DebutTrace("ApplicationManager", "Activate")
        Try
            If powerpointApp IsNot Nothing Then
                powerpointApp.Activate()
                ' ActiveWindow is read only when at least one window exists.
                If bActiveWindow AndAlso powerpointApp.Windows.Count > 0 Then
                    powerpointApp.ActiveWindow.Activate()
                End If
            End If
        Catch ex As Exception
            ' Activation errors are swallowed after a warning, so callers cannot detect a failed
            ' activation.
            Trace.TraceWarning("Error : " & ex.Message)
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "Activate")
    End Sub

    ''' <summary>
    ''' Affiche PowerPoint (fenêtre agrandie) et le met au premier plan.
    ''' </summary>
    Friend Shared Sub ShowApplication()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "ShowApplication")
        Try
            ' Hides the HTML container first, so PowerPoint and the container are not shown
            ' together; ShowHtmlContainer does the mirror step by minimizing PowerPoint.
            HideHtmlContainer()
            If powerpointApp IsNot Nothing Then
                powerpointApp.Visible = MsoTriState.msoTrue
                powerpointApp.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
                Activate()
            End If
        Catch ex As Exception
            ' On error the end trace is written twice: once here with the error text and once
            ' after the Try.
            Tools.Tracehelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "ShowApplication")
    End Sub

    ''' <summary>
    ''' Réduit PowerPoint.
    ''' </summary>
    Friend Shared Sub HideApplication()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "HideApplication")
        Try
            If powerpointApp IsNot Nothing Then
                powerpointApp.WindowState = PowerPointInterop.PpWindowState.ppWindowMinimized
            End If
        Catch ex As Exception
            Trace.TraceWarning("Error : " & ex.Message)
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "HideApplication")
    End Sub

    ''' <summary>
    ''' Supprime les fichiers temporaires (~$...) que PowerPoint laisse dans le dossier.
    ''' </summary>
    Friend Shared Sub deleteJALRALORTempFile(ByVal folder As String)
        Tools.Tracehelp.DebutTrace("ApplicationManager", "deleteJALRALORTempFile")
        Try
            ' A missing folder is not an error; nothing happens.
            If Directory.Exists(folder) Then
                ' Matches only names starting with "~$" in the top folder; subfolders are not
                ' searched.
                For Each f As String In Directory.GetFiles(folder, "~$*")
                    Try
                        ' Resetting the attributes clears read-only, so File.Delete does not
                        ' refuse such a file.
                        File.SetAttributes(f, FileAttributes.Normal)
                        File.Delete(f)
                    Catch ex As IOException
                        ' Fichier encore ouvert : il reste.
                    End Try
                Next
            End If
        Catch ex As Exception
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue durant la suppression des fichiers temporaires de " & folder, ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_DeleteFiles_Error
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "deleteJALRALORTempFile")
            Throw WExceptionThrow
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "deleteJALRALORTempFile")
    End Sub

    ''' <summary>
    ''' Vide le dossier (fichiers et sous-dossiers) ; le dossier reste.
    ''' </summary>
    Friend Shared Sub deleteAllFilesAndFolders(ByVal folder As String)
        Tools.Tracehelp.DebutTrace("ApplicationManager", "deleteAllFilesAndFolders")
        Try
            ' The folder itself is kept; only its content is removed.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(folder)
        Catch ex As Exception
            Dim WExceptionThrow As New WindowsApplicationException("Une erreur est survenue durant la suppression des fichiers de " & folder, ex)
            WExceptionThrow.ErrorNumber = enuExceptionNumber.ApplicationManager_DeleteFiles_Error
            Trace.TraceError("Error : " & WExceptionThrow.ToString)
            Tools.Tracehelp.FinTrace("ApplicationManager", "deleteAllFilesAndFolders")
            Throw WExceptionThrow
        End Try
        Tools.Tracehelp.FinTrace("ApplicationManager", "deleteAllFilesAndFolders")
    End Sub

#End Region

#Region "WORK WITH HTML CONTAINER"

    ''' <summary>
    ''' The assigned units' Init and Test use this property directly, so it must be non-Nothing
    ''' between InitHtmlContainer and CloseHtmlContainer.
    ''' </summary>
    Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
        Get
            Return htmlContainerManager
        End Get
    End Property

    Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
        ' A second call reuses the existing manager and only replaces its caption.
        If htmlContainerManager Is Nothing Then
            htmlContainerManager = New HtmlContainerManager()
        End If
        htmlContainerManager.SetCaption(formCaption)
    End Sub

    Friend Shared Sub ShowHtmlContainer()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")
        HideApplication()
        If htmlContainerManager IsNot Nothing Then
            htmlContainerManager.Show()
            ' Activate is skipped when the form was already disposed, which would otherwise raise
            ' an error.
            If Not htmlContainerManager.Form.IsDisposed Then htmlContainerManager.Form.Activate()
        End If
        Tools.Tracehelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
    End Sub

    Friend Shared Sub CloseHtmlContainer()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")
        ' Close runs only on a live form, but Dispose runs in every case. Clearing the field
        ' afterwards lets a second call, as happens in TestComplete followed by Dispose, find
        ' Nothing and do nothing, and lets the next InitHtmlContainer create a fresh manager.
        If htmlContainerManager IsNot Nothing Then
            If Not htmlContainerManager.Form.IsDisposed Then
                htmlContainerManager.Close()
            End If
            htmlContainerManager.Dispose()
        End If
        htmlContainerManager = Nothing
        Tools.Tracehelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
    End Sub

    Friend Shared Sub HideHtmlContainer()
        Tools.Tracehelp.DebutTrace("ApplicationManager", "HideHtmlContainer")
        ' Does nothing when no container exists.
        If htmlContainerManager IsNot Nothing Then
            htmlContainerManager.Hide()
        End If
        Tools.Tracehelp.FinTrace("ApplicationManager", "HideHtmlContainer")
    End Sub

#End Region

#Region "WORK WITH WAIT DIALOG"

    ''' <summary>
    ''' start pio wait dialog
    ''' </summary>
    Friend Shared Sub StartWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState, ByVal Title As String, ByVal Text As String, Optional ByVal MinimalDisplay As Integer = 2000, Optional ByVal WaitToDisplay As Integer = 1000)
        ' The manager is created lazily and reused by later calls until CloseWaitDialog releases
        ' it.
        If pioWaitDialogManager Is Nothing Then
            pioWaitDialogManager = New WaitDialogManager()
        End If
        ' The two timing arguments go in the opposite order to this method's signature:
        ' WaitToDisplay first, then MinimalDisplay. With the defaults, 1000 is passed before 2000.
        pioWaitDialogManager.StartSplashScreen(WaitState, Title, Text, WaitToDisplay, MinimalDisplay)
    End Sub

    ''' <summary>
    ''' close pio wait dialog
    ''' </summary>
    Friend Shared Sub CloseWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState)
        ' The manager is disposed and cleared only when CloseSplashScreen returns True for this
        ' state. Otherwise it is kept for a later call with another state.
        If pioWaitDialogManager IsNot Nothing AndAlso pioWaitDialogManager.CloseSplashScreen(WaitState) Then
            pioWaitDialogManager.Dispose()
            pioWaitDialogManager = Nothing
        End If
    End Sub

#End Region

End Class

End Namespace
