' Runs one Outlook exercise through the plugin's lifecycle phases and finally checks whether the
' reminder window is open. PreInit checks the environment, saves registry and user settings, and
' stores the current ApptReminders registry value in userParameters. InitComplete turns reminders
' off in the registry and closes any reminder window already shown. Test scores 100 if a reminder
' dialog with its expected button is found and 0 otherwise, and TestComplete writes the saved
' settings and reminder flag back. The userParameters instance links PreInit to TestComplete, so
' PreInit must read the flag before InitComplete overwrites it; each phase wraps unexpected errors
' in a WindowsApplicationException carrying its own number.
Imports Microsoft.Win32
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports PluginBase = TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Classe de l'unité affectée 7x6114 - Office - Identifier la boîte obtenue après l'envoi d'une tâche 
''' </summary>
''' <remarks>
''' <list>
'''		<item>Creation: 12/2016</item>
''' </list>	
''' </remarks>
Friend Class AU7x6114
    Inherits AssignedUnitModel

#Region "Fields"
    ''' <summary>
    ''' Objet des propriétés des boites de messagerie
    ''' </summary>
    Private userParameters As New Tools.UserParameters

    ''' <summary>
    ''' Objet des utilitaires JalralorFolders
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager

    ''' <summary>
    ''' Objet des utilitaires propres à ce Projet
    ''' </summary>
    Private common As New Tools.Common

    ''' <summary>
    ''' Objet de la gestion des fenêtres
    ''' </summary>
    Private dialogBox As New DialogBox
#End Region

#Region "Properties"
    ''' <summary>
    ''' Identifiant de l'unité
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the paths.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' Narrows the base class Paths to the Outlook component's Paths type so that
            ' SourceFilePath and Workingfolder can be reached; CType throws InvalidCastException
            ' if the stored object is of another type, while Nothing passes through unchanged.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            ' The value is stored in the base property, so this property and MyBase.Paths always
            ' refer to the same object.
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Pre - initialiser l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState

        ' Opens the trace for this phase; the matching FinTrace is called before exceptions are
        ' rethrown and before the normal return at the end.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' initialisation apres le preInit
            Dim state As PluginBase.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Each check below follows the same rule: the first state that is not Ok is returned
            ' at once, and the remaining steps and MyBase.PreInit are skipped.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' IsValidApplication and IsDialogBoxClosed run before anything is saved, so a failure
            ' here leaves no registry or user settings captured in userParameters.
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Sauvegarder les parametres contenus dans le regitre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'FInalisation CommonTasks
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            ' CommonTasks receives the Outlook process name and this unit's Paths, and it runs
            ' only after the registry values have been saved into userParameters.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Eviter la connexion automatique ou la deconnexion en cours
            state = My.Component.PreInit.isCorrectAccount()
            ' When isCorrectAccount fails, SaveParamUser and the reminder read below do not run,
            ' although SaveRegistryValues already has.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Récuper les paramêtres de l' utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'Lire l'état des rappels dans la base de registre
            userParameters.apptReminder = getRegistryApptReminder()

            '-------------------------------------------------------------------------

            'Afficher la boîte de réception
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            'FInalisation PreInit
            state = My.Component.PreInit.FinalTasks()
            ' The reminder flag was read above, before InitComplete writes False, so
            ' userParameters.apptReminder holds the user's own setting for TestComplete to
            ' restore; FinalTasks runs after the Inbox is shown maximized.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin's own type are rethrown unchanged with Throw, which
            ' keeps their stack trace and error number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which is tagged with this phase's number from
            ' enuExceptionNumber and written to the trace error log before it is thrown.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base implementation supplies the final state only when every step above returned Ok
        ' and nothing was thrown.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialiser l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing
        Dim folderSource As PluginBase.Component.FileInfos
        Dim folderInfoSource As PluginBase.Component.FolderInfos
        Dim folderInfoDestination As PluginBase.Component.FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'Finalisation initialisation
            Dim state As PluginBase.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            ' A non-Ok state from CommonTasks is returned before the current folder is displayed
            ' and before FinalTasks runs.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return state
            End If

            folderInfoSource = New PluginBase.Component.FolderInfos()
            folderInfoSource.SourceFolder = Paths.SourceFilePath
            folderInfoSource.DestinationFolder = Paths.Workingfolder

            'Afficher le contenu du dossier courant
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            'Finalisation initialisation
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exp
        Finally
            folderInfoSource = Nothing
            folderSource = Nothing
            folderInfoDestination = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' MyBase.Init is reached only when CommonTasks returned Ok and no exception occurred.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Post-Afficher l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function InitComplete() As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'Finalisation initialisation
            Dim state As PluginBase.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

            'Désactiver les rappels
            setRegistryApptReminder(False)

            'Fermer la fenetre Reminder si elle est ouverte après l'ouverture de Outlook
            Dim handle As IntPtr = hwndReminderWindowOpened()
            ' Turning reminders off only changes the registry, so a reminder window Outlook
            ' already shows on start-up is closed here, and the Test phase begins with none open;
            ' a zero handle from hwndReminderWindowOpened means no matching dialog was found and
            ' there is nothing to close.
            If handle.ToInt32 <> 0 Then
                dialogBox.closeWindow(handle)
            End If

            'Finalisation initialisation
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pre-tester l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim state As PluginBase.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Vérifier avant de tester 
            state = My.Component.PreTest.hasExplorer()
            ' The client window is activated, with False passed to Activate, only after
            ' hasExplorer has reported Ok.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Activer la fenêtre du Client
            My.Component.ApplicationManager.Activate(False)

            'Finalisation PreTest
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Tester l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result is assigned through the ByRef parameter before anything else, so the
        ' caller's variable already holds this fresh object even if an exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            'Vérifier l'ouverture de la fenetre "Reminder Window"
            Dim handle As IntPtr = hwndReminderWindowOpened()
            ' The score is all or nothing: no reminder dialog with its expected button gives 0 and
            ' the Html_Response_A message, while a found dialog gives 100 and HtmlWellDone. Both
            ' paths return Ok, so the result, not the state, carries the outcome.
            If handle.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Applying the test result
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Post-tester l'unité affectée
    ''' </summary>
    ''' <returns>Interop.AssignedUnit</returns>
    Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'Partie 1: Finalisation du testComplete
            Dim state As PluginBase.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' If CommonTasks is not Ok, the saved registry values are still restored before
            ' returning, except when the state asks to show a dialog and wait for a manual action.
            ' On this path only RestoreRegistryValues runs; the user parameters and the reminder
            ' flag are left as they are.
            If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Restaurer les parametres avant la sortie
                If state.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return state
            End If

            '-------------------------------------------------------------------------------

            'Partie 2 : Restaurer les parametres de l'utilisateur avant la sortie

            'Restaurer les parametres de l'utilisateur et l'état des rappels
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Writes back the value read in PreInit, undoing the False written by InitComplete;
            ' for example, a user whose reminders were on gets DWORD 1 again.
            setRegistryApptReminder(userParameters.apptReminder)

            'Fermer la fenetre Reminder si elle est ouverte avant la fermeture de Outlook
            Dim handle As IntPtr = hwndReminderWindowOpened()
            ' Any reminder dialog still open, including the one Test looked for, is closed here
            ' using the same detection as Test.
            If handle.ToInt32 <> 0 Then
                dialogBox.closeWindow(handle)
            End If

            '-------------------------------------------------------------------------------

            'Partie 3 : Restaurer les valeurs des clés de registres modifiés avant la sortie
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Finalisation du TestComplete
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6114_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exp
        End Try

        ' RestoreRegistryValues runs after the reminder flag is written, and FinalTasks receives
        ' Paths as the last step of the phase.
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Lire dans la base de registre les paramètres d'affichage de l'option de rappel
    ''' </summary>
    Private Function getRegistryApptReminder() As Boolean
        Dim regkey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "getRegistryApptReminder")

        Try
            'Ouvrir la clé de registre 'Preferences'
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Preferences", False)
            ' The Preferences key under HKEY_CURRENT_USER is opened read-only. A missing key or a
            ' missing ApptReminders value yields False; otherwise the value's text goes through
            ' CBool, so a DWORD 1 reads as "1" and gives True, and 0 gives False.
            If regkey IsNot Nothing Then

                'Lire les propriétés d'affichage
                If regkey.GetValue("ApptReminders") IsNot Nothing AndAlso CBool(regkey.GetValue("ApptReminders").ToString()) Then

                    TraceHelp.FinTrace(Me.GetType.ToString(), "getRegistryApptReminder")
                    Return True

                Else

                    TraceHelp.FinTrace(Me.GetType.ToString(), "getRegistryApptReminder")
                    Return False

                End If

            Else

                TraceHelp.FinTrace(Me.GetType.ToString(), "getRegistryApptReminder")
                Return False

            End If
        Catch ex As Exception
            ' Any exception only closes the trace; the function then ends without a Return and
            ' yields False, the Boolean default, so an unreadable key is treated as reminders off.
            TraceHelp.FinTrace(Me.GetType.ToString(), "getRegistryApptReminder")
        Finally
            ' The key is closed in Finally on every path, including the early Returns above,
            ' because Finally runs after them.
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
            regkey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ecrire dans la base de registre la valeur de la désactivation de l'option de rappel
    ''' </summary>
    Private Sub setRegistryApptReminder(ByVal bValue As Boolean)
        Dim regkey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "setRegistryApptReminder")

        Try
            'Ouvrir la clé de registre 'Preferences'
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Preferences", True)
            ' The key is opened writable; when it does not exist, OpenSubKey returns Nothing
            ' rather than creating it, so nothing is written.
            If regkey IsNot Nothing Then

                ' With RegistryValueKind.DWord the Boolean is stored as an integer, True as 1 and
                ' False as 0, which getRegistryApptReminder reads back through CBool.
                regkey.SetValue("ApptReminders", bValue, RegistryValueKind.DWord)

            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "setRegistryApptReminder")

        Catch ex As Exception
            ' Any exception ends here after the trace is closed; nothing is rethrown, so
            ' InitComplete and TestComplete continue as if the write had happened.
            TraceHelp.FinTrace(Me.GetType.ToString(), "setRegistryApptReminder")
        Finally
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
            regkey = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Vérifie que la fenetre "Reminder Window" est ouverte
    ''' </summary>
    ''' <returns>IntPtr</returns>
    Private Function hwndReminderWindowOpened() As IntPtr
        ' IntPtr.Zero is the not-found value, and it is what callers compare against to decide
        ' whether a reminder window is open.
        Dim handle As IntPtr = IntPtr.Zero

        TraceHelp.DebutTrace(Me.GetType.ToString(), "hwndReminderWindowOpened")

        Try

            'Recharger les propriétés "Reminder Window"
            handle = dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_Reminder_Title"), "#32770",
                                                True, 0)

            'Vérifier si la fenetre est ouverte
            If handle = IntPtr.Zero Then
                ' Two title resources are tried in turn for a window of the standard Windows
                ' dialog class #32770; the second title is searched only when the first finds
                ' nothing.
                handle = dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_Reminder_Title1"), "#32770",
                                             True, 0)
            End If

            'Fenetre ouverte
            If handle <> IntPtr.Zero Then

                ' A matching title alone is not enough: the dialog counts as the reminder window
                ' only if a Button whose text comes from Var_Reminder_Button is found with the
                ' dialog's handle passed in; otherwise Zero is returned even though a window with
                ' that title exists.
                If dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_Reminder_Button"),
                                           "Button", False, handle.ToInt32()) <> IntPtr.Zero Then
                    Return handle
                Else
                    Return IntPtr.Zero
                End If

            Else
                Return IntPtr.Zero
            End If

        Catch ex As Exception
            ' On an exception the trace is closed and the function ends without a Return, yielding
            ' IntPtr.Zero, so callers treat an error as no window being open.
            TraceHelp.FinTrace(Me.GetType.ToString(), "hwndReminderWindowOpened")
        End Try
    End Function
#End Region

#Region "Enums"
    ''' <summary>
    ''' Numéros des exceptions de l'unité affectée
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Consecutive numbers, one for each lifecycle phase, set as ErrorNumber on the wrapped
        ''' exception that the phase's general Catch block throws.
        ''' </summary>
        AU7x6114_PreInit_Error = 42506545
        AU7x6114_Init_Error = 42506546
        AU7x6114_InitComplete_Error = 42506547
        AU7x6114_PreTest_Error = 42506548
        AU7x6114_Test_Error = 42506549
        AU7x6114_TestComplete_Error = 42506550
    End Enum
#End Region

End Class
