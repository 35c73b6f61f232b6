Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools


Namespace My.Component

    '''<summary>
    ''' Classe ApplicationManager utilisée par toutes les unités qui utilisent Word : l'application,
    ''' son processus, le conteneur Html et la fenêtre d'attente.
    ''' </summary>
    Friend NotInheritable Class ApplicationManager
#Region "Propriétés"

        Private Shared wordApp As Microsoft.Office.Interop.Word.Application

        Private Shared currentHtmlContainer As HtmlContainerManager

        Private Shared wordProcess As Process

        Private Shared pioWaitDialogManager As WaitDialogManager = Nothing

        ''' <summary>
        ''' Set only when Word was already running at creation. It decides whether Dispose closes
        ''' Word.
        ''' </summary>
        Private Shared isAppliExist As Boolean = False

        ''' <summary>
        ''' Paramètres de l'utilisateur sauvegardés par PreInit et restitués par TestComplete.
        ''' </summary>
        Friend Shared Property currentUserRegkey As UserParameters

        ''' <summary>
        ''' Vue et zoom du document de l'utilisateur relevés à l'initialisation (-1 : non relevés),
        ''' restitués en quittant.
        ''' </summary>
        Friend Shared Property currentView As Integer = -1
        Friend Shared Property currentZoomPercent As Integer = -1

        ''' <summary>
        ''' Fichiers de travail de l'unité en cours, quand elle en a plusieurs.
        ''' </summary>
        Friend Shared Property ListOfFiles As List(Of String)

        ''' <summary>
        ''' Permet de gérer les codes de retours de la méthode IsApplicationAlive
        ''' </summary>
        Friend Enum EnuApplicationSate
            ''' <summary>
            ''' IsApplicationAlive returns NotCreated, HasExited, IsBusy or Ok, testing them in that
            ''' order.
            ''' </summary>
            None
            NotCreated
            HasExited
            NotVisible
            NotValide
            IsBusy
            Ok
        End Enum

        ''' <summary>
        ''' Permet de gérer les codes d'erreurs
        ''' </summary>
        Friend Enum enuExceptionNumber
            ApplicationManager_IsApplicationAlive_Error = 74541779
            ApplicationManager_IsApplicationBusy_Error = 74541780
            ApplicationManager_CreateNewApplication_Error = 74541781
            ApplicationManager_QuitApplication_Error = 74541782
        End Enum

        Friend Shared ReadOnly Property getProcess() As Process
            Get
                Return wordProcess
            End Get
        End Property

        Friend Shared Property Application() As Microsoft.Office.Interop.Word.Application
            Get
                Return wordApp
            End Get
            Set(ByVal value As Microsoft.Office.Interop.Word.Application)
                wordApp = value
            End Set
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' All members are Shared, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Crée une nouvelle application Word
        ''' </summary>
        ''' <param name="processName">Nom du processus de Word (WINWORD)</param>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim ProcessID As Integer = GetTotalProcessID(processName)
                ' A non-zero total means Word was already running before this call: Dispose then
                ' leaves that instance open.
                If ProcessID <> 0 Then
                    isAppliExist = True
                End If

                'Création de l'application
                wordApp = New Microsoft.Office.Interop.Word.Application
                Dim newProcessID As Integer = GetTotalProcessID(processName) - ProcessID
                If getProc(newProcessID) Is Nothing Then
                    newProcessID = GetTotalProcessID(processName)
                End If
                SetProcess(Process.GetProcessById(newProcessID))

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
        ''' Crée une nouvelle application Word par Shell sur le nom d'un processus, puis s'y rattache
        ''' </summary>
        Friend Shared Sub CreateNewApplicationByProcess(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplicationByProcess")

            wordApp = Nothing
            Dim ProcessID As Integer = GetTotalProcessID(processName)

            Process.Start(New ProcessStartInfo() With {
                    .FileName = processName & ".EXE",
                    .WindowStyle = ProcessWindowStyle.Maximized
                    })
            Thread.Sleep(2000)

            ' The difference between the sums before and after the start gives the ID of the new
            ' process.
            ProcessID = GetTotalProcessID(processName) - ProcessID
            If ProcessID <= 0 Then
                ProcessID = GetTotalProcessID(processName)
            End If
            SetProcess(Process.GetProcessById(ProcessID))

            ' Word registers its running object only some time after start.
            For p As Integer = 1 To 30
                wordApp = CType(getActiveObject("Word.Application"), Microsoft.Office.Interop.Word.Application)
                If wordApp IsNot Nothing Then
                    Exit For
                End If
                Thread.Sleep(100)
            Next p
            If wordApp Is Nothing Then
                CreateNewApplication(processName)
            End If

            TraceHelp.FinTrace("ApplicationManager", "CreateNewApplicationByProcess")
        End Sub

        Public Shared Function getActiveObject(ByVal sAppName As String) As Object
            Try
                ' Marshal.GetActiveObject throws when no instance is registered in the running
                ' object table. Callers receive Nothing in that case.
                Return Marshal.GetActiveObject(sAppName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Le document actif de Word, Nothing quand aucun document n'est ouvert.
        ''' </summary>
        Friend Shared Function getActiveDocument() As Microsoft.Office.Interop.Word.Document
            If wordApp Is Nothing OrElse wordApp.Documents.Count = 0 Then
                Return Nothing
            End If
            Return wordApp.ActiveDocument
        End Function

        ''' <summary>
        ''' Vérifie que les objets utilisés sont toujours valides
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate

            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")

            Try
                If wordApp Is Nothing Or wordProcess Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                    Return EnuApplicationSate.NotCreated
                End If

                If wordProcess.HasExited Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                If IsApplicationBusy() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If

                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "Ok")
                Return EnuApplicationSate.Ok

            Catch ex As Exception
                Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationAlive du module ApplicationManager", ex)
                WinAppEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error

                Trace.TraceError("Error : " & WinAppEx.ToString())

                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw WinAppEx
            End Try

        End Function

        ''' <summary>
        ''' Word refuse les appels (COMException) tant qu'une boîte de dialogue modale est ouverte.
        ''' </summary>
        ''' <returns>Retourne true si l'application est occupée</returns>
        Friend Shared Function IsApplicationBusy() As Boolean
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try
                Dim count As Integer = wordApp.Documents.Count
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
                Return False
            Catch comEx As COMException
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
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
        ''' Ferme l'application Word sans enregistrer, et libère l'objet
        ''' </summary>
        Friend Shared Sub QuitApplication()
            TraceHelp.DebutTrace("ApplicationManager", "QuitApplication")
            Try
                If wordApp IsNot Nothing Then
                    wordApp.Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                    ReleaseObject(wordApp)
                    wordApp = Nothing
                End If
            Catch ex As Exception
                Dim mEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture de Word", ex)
                mEx.ErrorNumber = enuExceptionNumber.ApplicationManager_QuitApplication_Error
                Trace.TraceError("Error : " & mEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "QuitApplication")
                Throw mEx
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            TraceHelp.FinTrace("ApplicationManager", "QuitApplication")
        End Sub

        ''' <summary>
        ''' Termine le processus Word par le Shell (taskkill), quand Word ne répond plus
        ''' </summary>
        Friend Shared Sub closeWdProcessByShell(ByVal processId As Integer)
            TraceHelp.DebutTrace("ApplicationManager", "closeWdProcessByShell")
            Dim p As Process = getProc(processId)
            If p IsNot Nothing AndAlso Not p.HasExited Then
                p.Kill()
                p.WaitForExit(5000)
            End If
            TraceHelp.FinTrace("ApplicationManager", "closeWdProcessByShell")
        End Sub

        ''' <summary>
        ''' Décharge un objet Interop de la mémoire
        ''' </summary>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            TraceHelp.DebutTrace("ApplicationManager", "ReleaseObject")
            Try
                If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then
                    Marshal.FinalReleaseComObject(o)
                End If
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
            Finally
                o = Nothing
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
        End Sub

        ''' <summary>
        ''' Dispose : ferme Word s'il n'était pas lancé avant le composant, et le conteneur Html
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            CloseHtmlContainer()
            If isAppliExist = False Then
                Try
                    QuitApplication()
                Catch ex As WindowsApplicationException
                    If wordProcess IsNot Nothing Then closeWdProcessByShell(wordProcess.Id)
                End Try
            End If
            wordApp = Nothing
            wordProcess = Nothing
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>
        ''' Active l'application Word
        ''' </summary>
        Friend Shared Sub Activate()
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            ' Every error is swallowed here, so Activate never throws.
            Try
                If wordApp IsNot Nothing Then
                    wordApp.Activate()
                    AppActivate(wordProcess.Id)
                    Call New DialogBox().setForeGroundHwnd(wordProcess.MainWindowHandle)
                End If
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Affiche l'application Word
        ''' </summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Try
                If wordApp IsNot Nothing Then
                    wordApp.Visible = True
                    wordApp.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                    Activate()
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Cache l'application Word
        ''' </summary>
        Friend Shared Sub HideApplication()
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            Try
                If wordApp IsNot Nothing Then
                    wordApp.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "HideApplication", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Force la langue du thread à 'en-US' : Word gère lui-même le multi langues.
        ''' </summary>
        Friend Shared Sub SetThreadLanguage()
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        End Sub

        ''' <summary>
        ''' Somme des ID des processus de ce nom dans la session ; 0 quand aucun.
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            Dim totalProcessID As Integer = 0
            For Each p As Process In Process.GetProcessesByName(processName)
                If p.SessionId = Process.GetCurrentProcess().SessionId Then totalProcessID += p.Id
            Next
            Return totalProcessID
        End Function

        Private Shared Function getProc(ByVal procid As Integer) As Process
            Try
                Return Process.GetProcessById(procid)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Retient le processus de Word, aussi pour le Manager (ResourceManager.processId).
        ''' </summary>
        Private Shared Sub SetProcess(ByVal p As Process)
            wordProcess = p
            Global.TelbeFen.Mediaplus.Components.Office.V2013.Word.ResourceManager.processId = p.Id
        End Sub
#End Region

#Region "HtmlContainerManager"

        Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
            Get
                Return currentHtmlContainer
            End Get
        End Property

        Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
            ' An existing container is reused and only its caption changes.
            If (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer = New HtmlContainerManager()
            End If

            currentHtmlContainer.SetCaption(formCaption)
        End Sub

        ''' <summary>
        ''' Affiche le container permettant d'obtenir une représentation visuelle Html
        ''' </summary>
        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")

            HideApplication()

            If Not (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer.Show()
                If Not currentHtmlContainer.Form.IsDisposed Then currentHtmlContainer.Form.Activate()
            End If

            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub

        ''' <summary>
        ''' Dispose l'instance du HtmlContainer
        ''' </summary>
        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")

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
        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")

            If Not (currentHtmlContainer Is Nothing) Then
                currentHtmlContainer.Hide()
            End If

            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

#End Region

#Region "WaitDialog"
        ''' <summary>
        ''' Démarre l'animation de la roue d'attente
        ''' </summary>
        Friend Shared Sub StartWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState, ByVal Title As String, ByVal Text As String, Optional ByVal MinimalDisplay As Integer = 2000, Optional ByVal WaitToDisplay As Integer = 1000)
            If pioWaitDialogManager Is Nothing Then pioWaitDialogManager = New WaitDialogManager
            pioWaitDialogManager.StartSplashScreen(WaitState, Title, Text, WaitToDisplay, MinimalDisplay)
        End Sub

        Friend Shared Sub CloseWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState)
            If Not pioWaitDialogManager Is Nothing Then
                If pioWaitDialogManager.CloseSplashScreen(WaitState) Then
                    pioWaitDialogManager.Dispose()
                    pioWaitDialogManager = Nothing
                End If
            End If
        End Sub
#End Region

    End Class

End Namespace
