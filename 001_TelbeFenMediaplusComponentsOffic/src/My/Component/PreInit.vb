' Runs the checks and setup steps that prepare the Outlook automation before an assigned unit
' starts, and cleans some of it up afterwards. The check functions return an
' AssignedUnit.ReadyState: either Ok, or a request to show a prepared message box and exit. initAU
' has to run first because it stores the resource manager that every message text and the process
' name are read from. SaveRegistryValues and SaveParamUser copy the user's Outlook window state
' and MRU registry values into a UserParameters object, and FinalTasks later closes windows and
' deletes the MRU values. Every Friend method wraps an unexpected exception in a
' WindowsApplicationException that carries its own number from enuExceptionNumber, and rethrows a
' WindowsApplicationException it receives without changing it.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook

Namespace My.Component

    ''' <summary>
    ''' Holds only Shared members and has a private constructor, so it works as a static helper; the
    ''' three Shared tool instances below are created once and reused by every call of every method.
    ''' </summary>
    Friend NotInheritable Class PreInit

        ''' <summary>
        ''' These are the error numbers set on the WindowsApplicationException that each method
        ''' builds when it wraps an unexpected exception. There is one member for each of the nine
        ''' Friend methods, so a handler can tell which step failed from ErrorNumber alone.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            ''' <summary>42506797</summary>
            PreInit_InitAU_Error = 42506797
            ''' <summary>42506798</summary>
            PreInit_CommonTasks_Error = 42506798
            ''' <summary>42506799</summary>
            PreInit_SaveParamUser_Error = 42506799
            ''' <summary>42506800</summary>
            PreInit_isDialogBoxClosed_Error = 42506800
            ''' <summary>42506801</summary>
            PreInit_FinalTasks_Error = 42506801
            ''' <summary>42506866</summary>
            PreInit_SaveRegistryValues_Error = 42506866
            ''' <summary>42506803</summary>
            PreInit_IsValidApplication_Error = 42506803
            ''' <summary>42506804</summary>
            PreInit_IsHtmlFileExist_Error = 42506804
            ''' <summary>43506636</summary>
            PreInit_isCorrectAccount_Error = 43506636
        End Enum

        ''' <summary>
        ''' Shared helper used for folder cleanup, profile checks and MRU registry access; being
        ''' Shared, all methods and all calls work on the same instance.
        ''' </summary>
        Private Shared commonTools As New Tools.Common
        ''' <summary>
        ''' Used only by FinalTasks, to close the open windows before the MRU values are deleted.
        ''' </summary>
        Private Shared jalralorManager As New JalralorFolderManager
        ''' <summary>
        ''' Used only by IsDialogBoxClosed, to act on the main window of the Outlook process.
        ''' </summary>
        Private Shared dialogBoxTool As New DialogBox

        ''' <summary>
        ''' Private so the class cannot be instantiated; every member is called through the type.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Returns ShowDialogAndExit with a warning message when the current Outlook account type
        ''' is EAS, and Ok for any other account type. It needs initAU to have run first so that the
        ''' message text can be read from Resources.AuResources.
        ''' </summary>
        Friend Shared Function isCorrectAccount() As AssignedUnit.ReadyState

            ' A separate Tools.Common instance is created here instead of the Shared commonTools,
            ' and only the account type is read from it.
            Dim commonCore As New Tools.Common
            Dim msgBox As MessageBoxContent = Nothing

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(isCorrectAccount))

            Try
                If commonCore.getCurrentAccountType() = Tools.Common.enuAccountType.EAS Then
                    msgBox = New MessageBoxContent With
                        {
                            .Message = Resources.AuResources.GetStringValue("General_Message_G"),
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Warning
                        }
                    ' Trace
                    Trace.TraceInformation("Retour : ShowDialogAndExit")
                    ' The message box content travels inside the ReadyState; this method never
                    ' displays it itself.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, msgBox)
                Else
                    ' Trace
                    Trace.TraceInformation("Retour : Ok")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch ex0 As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(isCorrectAccount))
                ' An exception that is already the application's own type keeps its original
                ' ErrorNumber and is rethrown unchanged, so a failure inside a helper is not
                ' renumbered by this method.
                Throw
            Catch ex As Exception
                ' Any other exception is wrapped with the original as its inner exception, so the
                ' first stack trace is kept, and it is tagged with this method's error number
                ' before being thrown.
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune " &
                    "Pre-Init" & "." & NameOf(isCorrectAccount) & " pour le test du type de compte Outlook",
                                                                                           ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(isCorrectAccount))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_isCorrectAccount_Error
                Throw wapEx
            End Try
        End Function

        ''' <summary>
        ''' Stores the resource manager in My.Component.Resources.AuResources. The other methods
        ''' read message texts and the process name from it, so this must be called before them. It
        ''' returns Ok unless the assignment itself throws.
        ''' </summary>
        Friend Shared Function initAU(ByVal resources As V1.AssignedUnit.ResourceManager) As AssignedUnit.ReadyState

            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(initAU))

            Try

                ' A second call replaces the stored manager, so all later messages come from the
                ' new one.
                My.Component.Resources.AuResources = resources

                ' Trace
                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(initAU))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune " &
                    "Pre-Init" & "." & NameOf(initAU) & " pour la préinitialisation d'une AU",
                                                                                           ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(initAU))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_InitAU_Error
                Throw wapEx
            End Try
        End Function

        ''' <summary>
        ''' Prepares the environment in a fixed order: it empties the working folder, makes sure an
        ''' Outlook application is running, and then checks that a profile is connected. It returns
        ''' ShowDialogAndExit with General_Message_E when no profile is connected, and Ok otherwise.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal processName As String, ByVal paths As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths) _
            As AssignedUnit.ReadyState

            Dim msgBox As MessageBoxContent = Nothing

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(CommonTasks))

            Try
                ' On vide le working folder
                commonTools.emptyTheFolder(paths.Workingfolder)

                ' On teste si on a déjà une instance en cours
                Select Case ApplicationManager.IsApplicationAlive()
                    ' Ok and NotConnected both leave the running instance in place; a missing
                    ' connection is left to the profile check below rather than handled by
                    ' starting a new application.
                    Case ApplicationManager.EnuApplicationSate.Ok, ApplicationManager.EnuApplicationSate.NotConnected
                    ' Every other state, including not alive or not responding, starts a new
                    ' application under the given process name.
                    Case Else
                        ' Application not alive or not responding
                        ' On crée l'application
                        ApplicationManager.CreateNewApplication(processName)
                End Select

                ' This check comes after the application step so that it sees the instance that
                ' was just found or created.
                If Not commonTools.isProfilConnected() Then
                    msgBox = New MessageBoxContent With
                        {
                            .Message = Resources.AuResources.GetStringValue("General_Message_E"),
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Warning
                        }
                    ' Trace
                    Trace.TraceInformation("Retour : ShowDialogAndExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, msgBox)
                End If

                ' Trace
                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(CommonTasks))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune " &
                    "Pre-Init" & "." & NameOf(CommonTasks) & " pour la préinitialisation d'une AU",
                                                                                           ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(CommonTasks))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Throw wapEx
            End Try
        End Function

        ''' <summary>
        ''' Prepares two kinds of registry state. When the Windows Search key is missing under the
        ''' current user, the Outlook general options key gets a PONT_STRING value of "60," if it
        ''' has none, and userParameters.quickSearch is set to True to record that the value was
        ''' added here. Then the seven MRU values are copied into userParameters and deleted from
        ''' the MRU key, so the caller keeps the original values while they are gone from the
        ''' registry.
        ''' </summary>
        Friend Shared Sub SaveRegistryValues(ByRef userParameters As UserParameters)

            Dim rkRegistrationKey As Microsoft.Win32.RegistryKey = Nothing
            ' Both paths are relative to HKEY_CURRENT_USER, since every open below goes through
            ' Registry.CurrentUser.
            Const cnMruKey As String = "Software\Microsoft\Office\15.0\Outlook\Options\General"
            Const cnWinSearchKey As String = "Software\Microsoft\Windows Search"

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(SaveRegistryValues))

            Try
                ' Ligne ajouté pour passer en fulltext sur Office 2010 
                ' Pour assurer le comportement identique entre Office 2007 et Office 2010
                rkRegistrationKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cnWinSearchKey, False)
                ' The key is opened only to test whether it exists and is closed at once. The
                ' variable still holds a reference afterwards, and that is what makes the next
                ' test skip the options branch.
                If Not rkRegistrationKey Is Nothing Then rkRegistrationKey.Close()
                If rkRegistrationKey Is Nothing Then
                    ' Opened writable because PONT_STRING may be set; if the options key does not
                    ' exist, nothing is written and quickSearch keeps its previous value.
                    rkRegistrationKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cnMruKey, True)
                    If Not rkRegistrationKey Is Nothing Then
                        ' An existing PONT_STRING is left untouched whatever it contains, and
                        ' quickSearch is then not changed.
                        If rkRegistrationKey.GetValue("PONT_STRING") Is Nothing Then
                            userParameters.quickSearch = True
                            rkRegistrationKey.SetValue("PONT_STRING", "60,", Microsoft.Win32.RegistryValueKind.String)
                        End If
                        rkRegistrationKey.Close()
                    End If
                End If
                ' Reassigning the variable here means the Finally block closes the MRU key; the
                ' keys opened above are already closed by this point.
                rkRegistrationKey = commonTools.getMruRegKey()
                If Not (rkRegistrationKey Is Nothing) Then
                    ' GetValue returns Nothing for a name that is absent, so a missing MRU entry
                    ' leaves the matching field as Nothing.
                    userParameters.businessCardMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.businessCardMRU))
                    userParameters.contactMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.contactMRU))
                    userParameters.fileOpenMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.fileOpenMRU))
                    userParameters.insertMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.insertMRU))
                    userParameters.moveFolderMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.moveFolderMRU))
                    userParameters.newMailMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.newMailMRU))
                    userParameters.searchMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.searchMRU))
                    ' The values are deleted only after all seven have been copied; doing it the
                    ' other way round would lose the user's lists.
                    commonTools.deleteMruValues(rkRegistrationKey)
                End If
                ' Trace
                Trace.TraceInformation("Retour : OK")
            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveRegistryValues))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant l'appel de la procédure " & "Pre-Init" & "." & NameOf(SaveRegistryValues) & " pour la sauvegarde des paramètres utilisateur", ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveRegistryValues))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_SaveRegistryValues_Error
                Throw wapEx
            Finally
                ' Runs on success and on failure alike, so the MRU key is released even when
                ' reading or deleting throws.
                If rkRegistrationKey IsNot Nothing Then rkRegistrationKey.Close()
            End Try
            ' Trace
            TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveRegistryValues))
        End Sub

        ''' <summary>
        ''' Captures the Outlook window state before the preinit changes it: the number of
        ''' explorers, the first explorer's folder IDs, default folder type and view name, the
        ''' calendar date and mode, the window state, and the seven MRU registry values. Unlike
        ''' SaveRegistryValues, it reads the MRU values but leaves them in the registry.
        ''' </summary>
        Friend Shared Sub SaveParamUser(ByRef userParameters As UserParameters)
            Dim rkRegistrationKey As Microsoft.Win32.RegistryKey = Nothing

            Dim disExplorer As Explorer = Nothing
            ' DisplayedDates comes back as an untyped array, so its elements are read with
            ' GetValue.
            Dim dates As Array

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(SaveParamUser))
            Try
                ' When no explorer is open, one is created on the default Inbox, shown and
                ' maximized, so there is always an explorer to read folder and view properties
                ' from. countExplorers below therefore includes this new one.
                If ApplicationManager.Application.Explorers.Count = 0 Then
                    ' Création du explorer permettant de récupérer les properties
                    disExplorer = ApplicationManager.Application.Explorers.Add(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox
                        ), OlFolderDisplayMode.olFolderDisplayNormal)
                    disExplorer.Display()
                    disExplorer.WindowState = OlWindowState.olMaximized
                End If

                userParameters.countExplorers = ApplicationManager.Application.Explorers.Count
                ' Récupération si un explorer est ouvert
                If ApplicationManager.Application.Explorers.Count > 0 Then
                    ' Explorers is a 1-based COM collection, so index 1 is the first explorer. Its
                    ' folder properties are read only when it has a current folder.
                    If Not ApplicationManager.Application.Explorers(1).CurrentFolder Is Nothing Then
                        userParameters.activeFolderEntryId = ApplicationManager.Application.Explorers(1).CurrentFolder.EntryID
                        userParameters.activeFolderStoreId = ApplicationManager.Application.Explorers(1).CurrentFolder.StoreID
                        userParameters.currentDefaultFolderType = commonTools.getCurrentDefaultFolder(ApplicationManager.Application.Explorers(
                                                                                                    1).CurrentFolder)
                        userParameters.currentViewName = ApplicationManager.Application.Explorers(1).CurrentFolder.CurrentView.Name
                        ' The calendar test uses ActiveExplorer rather than Explorers(1), so the
                        ' date and mode come from whichever explorer is active, which need not be
                        ' the one whose folder IDs were saved above.
                        If TypeOf ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView Is CalendarView Then
                            dates = CType(ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView, CalendarView).DisplayedDates
                            ' DisplayedDates can be empty. Only its first element is kept, for
                            ' example the first day of a displayed week.
                            If dates.Length > 0 Then
                                userParameters.currentViewCalendarDate = dates.GetValue(0)
                            End If
                            ' Gets -1 when none of the known calendar view buttons is pressed.
                            userParameters.currentViewCalendarMode = getCalendarViewMode()
                        End If
                    End If
                    ' Read even when the first explorer has no current folder.
                    userParameters.explorerWindowState = ApplicationManager.Application.Explorers(1).WindowState
                End If

                ' Sauvegarde des paramètres liés aux menus Mru
                ' Ceux-ci seront modifiés par le preInit
                rkRegistrationKey = commonTools.getMruRegKey()
                ' The values are only read here; deleting them is left to SaveRegistryValues and
                ' FinalTasks.
                If Not (rkRegistrationKey Is Nothing) Then
                    userParameters.businessCardMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.businessCardMRU))
                    userParameters.contactMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.contactMRU))
                    userParameters.fileOpenMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.fileOpenMRU))
                    userParameters.insertMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.insertMRU))
                    userParameters.moveFolderMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.moveFolderMRU))
                    userParameters.newMailMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.newMailMRU))
                    userParameters.searchMRU = rkRegistrationKey.GetValue(commonTools.getNameMruKey(Tools.Common.eMruType.searchMRU))
                End If

                ' Trace
                Trace.TraceInformation("Retour : OK")
            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveParamUser))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant l'appel de la procédure " & "Pre-Init" & "." & NameOf(SaveParamUser) & " pour la sauvegarde des paramètres utilisateur", ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveParamUser))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Throw wapEx
            Finally
                ' Closes the MRU key whether the copy succeeded or threw; an explorer created
                ' above stays open.
                If rkRegistrationKey IsNot Nothing Then rkRegistrationKey.Close()
            End Try
            ' Trace
            TraceHelp.FinTrace(NameOf(PreInit), NameOf(SaveParamUser))

        End Sub

        ''' <summary>
        ''' Closes the profile selection dialog when the process named by the ApplicationProcessName
        ''' resource exists. It then returns ShowDialogAndExit with General_Message_AL if that
        ''' process is busy, and Ok otherwise.
        ''' </summary>
        Friend Shared Function IsDialogBoxClosed() As AssignedUnit.ReadyState
            Dim msgBox As New MessageBoxContent

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(IsDialogBoxClosed))

            Try

                ' Si la boite de dialogue de sélection du profil est ouverte alors on la ferme
                If Not ApplicationManager.GetExistingProcess(Resources.AuResources.GetStringValue("ApplicationProcessName")) Is Nothing Then
                    ' Ferme la fenetre de sélection du profil
                    dialogBoxTool.closeExcludeDialogBox(ApplicationManager.getProcess.MainWindowHandle)
                End If

                ' Vérifie que l'application n'est pas occupée
                If Not ApplicationManager.getProcess Is Nothing AndAlso ApplicationManager.IsApplicationBusy() Then
                    ' The MessageBoxContent created at the start is filled in only on this path;
                    ' the Ok path returns without it.
                    With msgBox
                        .Message = Resources.AuResources.GetStringValue("General_Message_AL")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' Trace
                    Trace.TraceInformation("Retour : ShowDialogAndExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, msgBox)
                Else
                    ' Trace
                    Trace.TraceInformation("Retour : Ok")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsDialogBoxClosed))
                Throw
            Catch ex As Exception
                Dim WapEx As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant l'appel de la fonction " & "Pre-Init" & "." & NameOf(IsDialogBoxClosed) &
                    " pour la vérification de la présence d'une boite de dialogue ouverte à l'ouverture du point", ex)
                WapEx.ErrorNumber = enuExceptionNumber.PreInit_isDialogBoxClosed_Error
                ' Trace
                Trace.TraceError("Error : " & WapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsDialogBoxClosed))

                Throw WapEx
            End Try
        End Function

        ''' <summary>
        ''' Closes the open mail and appointment windows through jalralorManager, then deletes the
        ''' MRU values from the registry. It returns Ok on success, and any other failure is wrapped
        ''' as PreInit_FinalTasks_Error.
        ''' </summary>
        Friend Shared Function FinalTasks() As AssignedUnit.ReadyState
            Dim rkRegistrationKey As Microsoft.Win32.RegistryKey = Nothing

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(FinalTasks))

            Try
                ' Ferme les fenêtres de création de mail ou rendez-vous
                jalralorManager.closeAllJalralorWindows()

                ' On supprime les valeurs mru
                rkRegistrationKey = commonTools.getMruRegKey()
                ' The key comes from the same getMruRegKey call that SaveRegistryValues and
                ' SaveParamUser read from, so the entries removed here are the ones those methods
                ' copied.
                commonTools.deleteMruValues(rkRegistrationKey)

                ' Fin des tâches
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks), "Ok")
                ' Here the end trace is written with its Ok result before the method returns.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction " _
                                                                                           & "Pre-Init" & "." & NameOf(FinalTasks) &
                                                                                           " pour la finalisation du pre-init de la question", ex)
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks))
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Throw wapEx
            Finally
                If rkRegistrationKey IsNot Nothing Then rkRegistrationKey.Close()
            End Try
        End Function

        ''' <summary>
        ''' Checks two preconditions and returns ShowDialogAndImmediateExit with General_Message_E
        ''' when either fails: the Outlook.Application.15 ProgID must resolve to a registered COM
        ''' type, and a current profile name must exist. Ok is returned only when both checks pass.
        ''' </summary>
        Friend Shared Function IsValidApplication() As AssignedUnit.ReadyState
            Dim msgBox As New MessageBoxContent

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(IsValidApplication))

            Try

                ' Vérifie que l'application existe
                If ComRegistry.ClassRegistry.GetTypeFromProgID("Outlook.Application.15") Is Nothing Then
                    ' The same msgBox instance is filled on either failing path, and at most one
                    ' of those paths runs per call.
                    With msgBox
                        .Message = Resources.AuResources.GetStringValue("General_Message_E")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' Trace
                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBox)
                End If

                ' A Nothing profile name gets the same message and result as a missing
                ' application.
                If commonTools.getCurrentProfileName() Is Nothing Then

                    With msgBox
                        .Message = Resources.AuResources.GetStringValue("General_Message_E")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' Trace
                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBox)
                End If

                ' Trace
                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsValidApplication))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                ' Trace
                Trace.TraceError("Error : " & wapEx.ToString())
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsValidApplication))
                Throw wapEx
            End Try
        End Function

        ''' <summary>
        ''' Checks that a resource path, given as a URI, points to an existing file. It returns
        ''' ShowDialogAndImmediateExit with General_Message_AZ when a file URI names a missing file,
        ''' and Ok in every other case that does not throw.
        ''' </summary>
        Friend Shared Function IsHtmlFileExist(ByVal pathResource As String) As AssignedUnit.ReadyState
            Dim msgBox As New MessageBoxContent

            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(IsHtmlFileExist))

            Try
                ' A relative or malformed string makes this constructor throw. That ends up as
                ' PreInit_IsHtmlFileExist_Error rather than as a ShowDialog result; for example,
                ' "page.html" alone throws.
                Dim uriTempo As New Uri(pathResource)

                ' Any other scheme, such as http, skips the check and falls through to Ok without
                ' looking for the resource.
                If uriTempo.Scheme = Uri.UriSchemeFile Then
                    Dim finTempo As New System.IO.FileInfo(uriTempo.LocalPath)

                    ' FileInfo.Exists is False for a missing file and also when a directory sits
                    ' at that path.
                    If Not finTempo.Exists Then
                        With msgBox
                            .Message = Resources.AuResources.GetStringValue("General_Message_AZ")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With
                        ' Trace
                        TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "ShowDialogAndImmediateExit")
                        ' Uses ShowDialogAndImmediateExit, like IsValidApplication, whereas
                        ' isCorrectAccount, CommonTasks and IsDialogBoxClosed return
                        ' ShowDialogAndExit.
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBox)
                    End If
                End If

                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch WAEx As WindowsApplicationException
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist))
                Throw
            Catch ex As Exception
                Dim wapEx As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                wapEx.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "Error : " & wapEx.ToString())
                Throw wapEx
            End Try
        End Function

        ''' <summary>
        ''' Maps the pressed view button of the active explorer to the integer saved as
        ''' currentViewCalendarMode: DailyView gives 0, WorkWeek 4, WeeklyView 1 and MonthlyView 2.
        ''' The buttons are tested in that order, so if more than one reports pressed, the earlier
        ''' one wins. There is no Try block here, so a failure surfaces through SaveParamUser as
        ''' PreInit_SaveParamUser_Error.
        ''' </summary>
        Private Shared Function getCalendarViewMode() As Integer
            ' Trace
            TraceHelp.DebutTrace(NameOf(PreInit), NameOf(getCalendarViewMode))

            ' l'explorer est en affichage calendrier jour
            If ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("DailyView") Then
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(getCalendarViewMode))
                Return 0
            ElseIf ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("WorkWeek") Then
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(getCalendarViewMode))
                Return 4
            ElseIf ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("WeeklyView") Then
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(getCalendarViewMode))
                Return 1
            ElseIf ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("MonthlyView") Then
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(getCalendarViewMode))
                Return 2
            Else
                ' Trace
                TraceHelp.FinTrace(NameOf(PreInit), NameOf(getCalendarViewMode))
                ' Reached only when none of the four buttons is pressed, so the saved mode records
                ' that no known calendar view was detected.
                Return -1
            End If

        End Function
    End Class
End Namespace
