Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools


Namespace My.Component

    '''<summary>
    ''' Classe ApplicationManager utilisée par toutes les unités templates qui utilisent Excel :
    ''' l'application Excel, son processus, le conteneur Html et la fenêtre d'attente.
    ''' </summary>
    Friend NotInheritable Class ApplicationManager

#Region "Propriétés"

        Private Shared xlApp As Microsoft.Office.Interop.Excel.Application
        Private Shared xlProcess As Process
        Private Shared currentHtmlContainer As HtmlContainerManager
        Private Shared pioWaitDialogManager As WaitDialogManager = Nothing

        ''' <summary>
        ''' Langues des ressources partagées, dans l'ordre des valeurs "fr;en" (posLangue).
        ''' </summary>
        Private Shared ReadOnly resourceLanguages As String() = {"fr", "en"}

        ''' <summary>
        ''' Etats rendus par IsApplicationAlive
        ''' </summary>
        Friend Enum ApplicationSate
            Ok
            NotVisible
            IsBusy
            HasExited
            IsNotAlive
        End Enum

        Private Enum enuExceptionNumber
            ApplicationManager_IsApplicationAlive_Error = 64510130
            ApplicationManager_CreateNewApplication_Error = 64510131
        End Enum

        ''' <summary>Paramètres de l'utilisateur sauvegardés au PreInit, restaurés au TestComplete.</summary>
        Friend Shared Property currentUserRegkey As UserParameters

        ''' <summary>Culture du thread au démarrage de l'exercice.</summary>
        Friend Shared Property InitialCultureInfo As CultureInfo = Thread.CurrentThread.CurrentCulture

        Friend Shared Property Application() As Microsoft.Office.Interop.Excel.Application
            Get
                Return xlApp
            End Get
            Set(ByVal value As Microsoft.Office.Interop.Excel.Application)
                xlApp = value
            End Set
        End Property

        Friend Shared ReadOnly Property GetProcess() As Process
            Get
                Return xlProcess
            End Get
        End Property

        ''' <summary>Culture de la langue d'interface d'Excel (celle de l'utilisateur quand Excel n'est pas lancé).</summary>
        Friend Shared ReadOnly Property CurrentCulture() As CultureInfo
            Get
                If xlApp Is Nothing Then Return Thread.CurrentThread.CurrentUICulture
                Return New CultureInfo(CInt(xlApp.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)))
            End Get
        End Property

        ''' <summary>Position de la langue des formules (celle de l'interface) parmi les valeurs "fr;en".</summary>
        Friend Shared ReadOnly Property FormulaCulture() As Integer
            Get
                Return GetUILanguage()
            End Get
        End Property

#End Region

        ''' <summary>
        ''' All members are Shared, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Langues"

        ''' <summary>Position de la langue d'interface d'Excel parmi les langues des ressources.</summary>
        Friend Shared Function GetUILanguage() As Integer
            Return LanguagePosition(CurrentCulture)
        End Function

        ''' <summary>Position de la langue du thread courant parmi les langues des ressources.</summary>
        Friend Shared Function GetThreadLanguage() As Integer
            Return LanguagePosition(Thread.CurrentThread.CurrentCulture)
        End Function

        Private Shared Function LanguagePosition(ByVal culture As CultureInfo) As Integer
            Return Math.Max(0, Array.IndexOf(resourceLanguages, culture.TwoLetterISOLanguageName))
        End Function

        ''' <summary>Le thread prend la culture de l'interface d'Excel (séparateurs des formules).</summary>
        Friend Shared Sub SetCurrentThreadCulture()
            Thread.CurrentThread.CurrentCulture = CurrentCulture
        End Sub

#End Region

#Region "Application"

        ''' <summary>
        ''' Crée une nouvelle application Excel et retrouve son processus par son nom
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim before As Integer() = Process.GetProcessesByName(processName).Select(Function(p) p.Id).ToArray()
                xlApp = New Microsoft.Office.Interop.Excel.Application
                ' Le processus créé est celui qui n'existait pas avant la création.
                xlProcess = Process.GetProcessesByName(processName).FirstOrDefault(Function(p) Not before.Contains(p.Id))
                If xlProcess Is Nothing Then xlProcess = Process.GetProcessesByName(processName).First()
                Tools.ResourceManager.processId = xlProcess.Id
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
        ''' Démarrage d'Excel par son exécutable puis rattachement à l'objet actif : la table des
        ''' objets actifs n'est pas lisible ici, False laisse la création simple se faire.
        ''' </summary>
        Friend Shared Function CreateNewApplicationByProcess(ByVal processName As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Vérifie que l'application est toujours valide
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As ApplicationSate
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                Dim state As ApplicationSate
                If xlApp Is Nothing OrElse xlProcess Is Nothing Then
                    state = ApplicationSate.IsNotAlive
                ElseIf xlProcess.HasExited Then
                    state = ApplicationSate.HasExited
                ElseIf Not xlApp.Ready OrElse Not xlApp.Interactive Then
                    state = ApplicationSate.IsBusy
                ElseIf Not xlApp.Visible Then
                    state = ApplicationSate.NotVisible
                Else
                    state = ApplicationSate.Ok
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", state.ToString())
                Return state
            Catch ex As Exception
                Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue lors du IsApplicationAlive du module ApplicationManager", ex)
                WinAppEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & WinAppEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw WinAppEx
            End Try
        End Function

        ''' <summary>
        ''' Active l'application Excel
        ''' </summary>
        Friend Shared Sub Activate()
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            ' Activate never throws: a window that can't take the focus is left as it is.
            Try
                If xlApp IsNot Nothing Then
                    xlApp.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                    AppActivate(xlProcess.Id)
                End If
            Catch ex As Exception
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Affiche l'application Excel
        ''' </summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            If xlApp IsNot Nothing Then
                xlApp.Visible = True
                xlApp.ScreenUpdating = True
                Activate()
            End If
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Cache l'application Excel
        ''' </summary>
        Friend Shared Sub HideApplication()
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            If xlApp IsNot Nothing Then xlApp.Visible = False
            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Ferme tous les classeurs ouverts sans les enregistrer
        ''' </summary>
        Friend Shared Sub CloseAllOpenDocuments()
            TraceHelp.DebutTrace("ApplicationManager", "CloseAllOpenDocuments")
            If xlApp IsNot Nothing Then
                For Each book As Microsoft.Office.Interop.Excel.Workbook In xlApp.Workbooks.Cast(Of Microsoft.Office.Interop.Excel.Workbook)().ToList()
                    book.Close(False)
                Next
            End If
            TraceHelp.FinTrace("ApplicationManager", "CloseAllOpenDocuments")
        End Sub

        ''' <summary>
        ''' Ferme l'application Excel
        ''' </summary>
        Friend Shared Sub CloseApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")
            Try
                If xlApp IsNot Nothing Then
                    CloseAllOpenDocuments()
                    xlApp.Quit()
                End If
            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                xlApp = Nothing
                xlProcess = Nothing
            End Try
            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub

        ''' <summary>
        ''' Ferme l'application, le conteneur Html et la fenêtre d'attente
        ''' </summary>
        Friend Shared Sub Dispose()
            CloseApplication()
            CloseHtmlContainer()
            CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub

#End Region

#Region "HtmlContainerManager"

        ''' <summary>
        ''' Affiche le container Html, l'application étant cachée
        ''' </summary>
        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")
            HideApplication()
            If currentHtmlContainer IsNot Nothing Then
                currentHtmlContainer.Show()
                If Not currentHtmlContainer.Form.IsDisposed Then currentHtmlContainer.Form.Activate()
            End If
            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub

        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")
            If currentHtmlContainer IsNot Nothing Then currentHtmlContainer.Hide()
            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

        ''' <summary>
        ''' Dispose l'instance du HtmlContainer
        ''' </summary>
        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")
            If currentHtmlContainer IsNot Nothing Then
                If Not currentHtmlContainer.Form.IsDisposed Then currentHtmlContainer.Close()
                currentHtmlContainer.Dispose()
            End If
            currentHtmlContainer = Nothing
            TraceHelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
        End Sub

#End Region

#Region "Fenêtre d'attente"

        ''' <summary>
        ''' Démarre l'animation de la roue d'attente
        ''' </summary>
        Friend Shared Sub StartWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState, ByVal Title As String, ByVal Text As String, Optional ByVal MinimalDisplay As Integer = 2000, Optional ByVal WaitToDisplay As Integer = 1000)
            If pioWaitDialogManager Is Nothing Then pioWaitDialogManager = New WaitDialogManager
            pioWaitDialogManager.StartSplashScreen(WaitState, Title, Text, WaitToDisplay, MinimalDisplay)
        End Sub

        Friend Shared Sub CloseWaitDialog(ByVal WaitState As WaitDialogManager.WaitDialogShowState)
            If pioWaitDialogManager IsNot Nothing AndAlso pioWaitDialogManager.CloseSplashScreen(WaitState) Then
                pioWaitDialogManager.Dispose()
                pioWaitDialogManager = Nothing
            End If
        End Sub

#End Region

    End Class

End Namespace
