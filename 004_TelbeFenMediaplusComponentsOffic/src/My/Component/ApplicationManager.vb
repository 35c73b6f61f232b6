Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions

Imports AccessInterop = Microsoft.Office.Interop.Access


Namespace My.Component

    '''<summary>
    ''' Classe ApplicationManager utilisée par toutes les unités templates qui utilisent Access :
    ''' crée l'application Access, retrouve son processus, l'affiche, la cache, l'active et la ferme,
    ''' et porte le conteneur Html et la fenêtre d'attente.
    ''' </summary>
    Friend NotInheritable Class ApplicationManager
#Region "Propriétés"

        ''' <summary>
        ''' Nom du processus d'Access (sans extension)
        ''' </summary>
        Private Const processName As String = "MSACCESS"

        Private Shared accessApp As AccessInterop.Application

        Private Shared currentHtmlContainer As HtmlContainerManager

        Private Shared accessProcess As Process

        Private Shared pioWaitDialogManager As WaitDialogManager = Nothing

        ''' <summary>
        ''' Set only when Access was already running at creation. It decides whether Dispose closes
        ''' Access.
        ''' </summary>
        Private Shared isAppliExist As Boolean = False

        ''' <summary>
        ''' Permet de gérer les codes de retours de la méthode IsApplicationAlive
        ''' </summary>
        Friend Enum EnuApplicationSate
            ''' <summary>
            ''' IsApplicationAlive returns NotCreated, HasExited, IsBusy, NotVisible or Ok, testing
            ''' them in that order.
            ''' </summary>
            NotCreated
            HasExited
            NotVisible
            IsBusy
            Ok
        End Enum

        ''' <summary>
        ''' Permet de gérer les codes d'erreurs
        ''' </summary>
        Friend Enum enuExceptionNumber
            ApplicationManager_IsApplicationAlive_Error = 74685790
            ApplicationManager_IsApplicationBusy_Error = 74685791
            ApplicationManager_CreateNewApplication_Error = 74685792
            ApplicationManager_IsPrinterExist_Error = 74685793
        End Enum

        Friend Shared ReadOnly Property getProcess() As Process
            Get
                Return accessProcess
            End Get
        End Property

        Friend Shared Property Application() As AccessInterop.Application
            Get
                Return accessApp
            End Get
            Set(ByVal value As AccessInterop.Application)
                accessApp = value
            End Set
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' All members are Shared, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

        ''' <summary>
        ''' Vérifie que les objets utilisés sont toujours valides
        ''' </summary>
        ''' <returns>Permet de récupérer le code de retour de l'état de l'application</returns>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate

            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")

            Try
                ' The process must exist before a call is made on the application.
                If accessApp Is Nothing Or accessProcess Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                    Return EnuApplicationSate.NotCreated
                End If

                If accessProcess.HasExited Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                ' Pour les pro qui font on fermer l'application par le mode taches!!
                If Not isStillApplication() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                If IsApplicationBusy() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If

                If Not accessApp.Visible Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotVisible")
                    Return EnuApplicationSate.NotVisible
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
        ''' Vérifie que l'application est disponible : une boîte de dialogue (un formulaire modal)
        ''' ouverte l'occupe.
        ''' </summary>
        ''' <returns>Retourne true si l'application est occupée</returns>
        Friend Shared Function IsApplicationBusy() As Boolean

            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")

            Try
                If Not accessProcess.HasExited Then
                    For Each openForm As AccessInterop.Form In accessApp.Forms
                        If openForm.Modal Then
                            TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                            Return True
                        End If
                    Next
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
                Return False
            Catch comEx As COMException
                ' Access refuses the call while it is busy.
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

        Private Shared Function isStillApplication() As Boolean
            Try
                ' Used only as a liveness probe. The value read is discarded.
                Dim userControl As Boolean = accessApp.UserControl
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Crée une nouvelle application Access
        ''' </summary>
        Friend Shared Sub CreateNewApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim totalProcessID As Integer = GetTotalProcessID(processName)
                ' A non-zero total means Access was already running before this call. Dispose
                ' then leaves that instance open.
                If totalProcessID <> 0 Then
                    isAppliExist = True
                End If

                'Création de l'application
                accessApp = New AccessInterop.ApplicationClass

                ' The difference between the sums after and before the creation gives the ID of
                ' the one new process; with no other Access running it is the total itself.
                Dim newProcessID As Integer = GetTotalProcessID(processName) - totalProcessID
                If getProc(newProcessID) Is Nothing Then
                    newProcessID = GetTotalProcessID(processName)
                End If
                accessProcess = Process.GetProcessById(newProcessID)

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
        ''' Ferme l'application Access
        ''' </summary>
        Friend Shared Sub CloseApplication()

            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")

            Try
                If accessApp IsNot Nothing Then
                    'Quitte l'application si elle existe encore
                    Trace.TraceInformation("Quitte l'application si elle existe encore")
                    accessApp.Quit()
                    ReleaseObject(accessApp)
                End If

            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                accessApp = Nothing
                accessProcess = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub

        ''' <summary>
        ''' Décharge un objet Interop de la mémoire
        ''' </summary>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            TraceHelp.DebutTrace("ApplicationManager", "ReleaseObject")
            ' Only a COM object has a reference count to release.
            If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then
                Marshal.FinalReleaseComObject(o)
            End If
            TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
        End Sub

        ''' <summary>
        ''' Dispose
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            ' Closes Access only when this class did not find an instance already running.
            If isAppliExist = False Then
                CloseApplication()
            End If
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>
        ''' The sum of the IDs of every matching process in the current session, and 0 when none
        ''' match.
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            Dim totalProcessID As Integer = 0
            For Each p As Process In Array.FindAll(Process.GetProcessesByName(processName, "."), New Predicate(Of Process)(AddressOf findProcess))
                totalProcessID += p.Id
            Next
            Return totalProcessID
        End Function

        Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
            Return pProcess.SessionId = Process.GetCurrentProcess().SessionId
        End Function

        Private Shared Function getProc(ByVal procid As Integer) As Process
            Try
                Return Process.GetProcessById(procid)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Active l'application Access
        ''' </summary>
        Friend Shared Sub Activate()
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            ' Every error is swallowed here, so Activate never throws.
            Try
                If accessApp IsNot Nothing AndAlso accessProcess IsNot Nothing Then
                    AppActivate(accessProcess.Id)
                End If
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Affiche l'application Access et la laisse à l'utilisateur
        ''' </summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Try
                If accessApp IsNot Nothing Then
                    accessApp.Visible = True
                    accessApp.UserControl = True
                    Activate()
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Cache l'application Access
        ''' </summary>
        Friend Shared Sub HideApplication()
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            Try
                If accessApp IsNot Nothing Then
                    accessApp.Visible = False
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "HideApplication", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Vérifie si une imprimante est installée
        ''' </summary>
        ''' <remarks>Cette information est utilisée pour la fonctionnalité "Imprimer". Si aucune imprimante n'est installée
        ''' dans l'environnement de production cela peut entrainer un comportement anormal de l'application Access</remarks>
        Friend Shared Function IsPrinterExist(ByVal resources As ResourceManager) As ReadyState

            Dim mMessageBoxContent As New MessageBoxContent
            TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")

            Try
                ' With no printer installed, the exercise is skipped with a warning instead of
                ' running.
                If PrinterSettings.InstalledPrinters.Count = 0 Then
                    mMessageBoxContent.Message = resources.GetStringValue("General_Message_BA")
                    mMessageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mMessageBoxContent.Buttons = MessageBoxButtons.OK
                    mMessageBoxContent.Icon = MessageBoxIcon.Warning
                    TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "ShowDialogAndGoToNextAU")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, mMessageBoxContent)
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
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
                SetFocusHtmlContainer()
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

        Private Shared Sub SetFocusHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "SetFocusHtmlContainer")

            If (Not HtmlContainer Is Nothing) AndAlso (Not HtmlContainer.Form Is Nothing) AndAlso Not HtmlContainer.Form.IsDisposed Then
                HtmlContainer.Form.Activate()
            End If

            TraceHelp.FinTrace("ApplicationManager", "SetFocusHtmlContainer")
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
                ' The manager is released only when CloseSplashScreen returns True for this state.
                If pioWaitDialogManager.CloseSplashScreen(WaitState) Then
                    pioWaitDialogManager.Dispose()
                    pioWaitDialogManager = Nothing
                End If
            End If
        End Sub
#End Region

    End Class

End Namespace
