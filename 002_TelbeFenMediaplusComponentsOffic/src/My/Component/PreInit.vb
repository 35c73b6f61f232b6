' Runs the pre-initialisation steps done before a question is delivered, each returning an
' AssignedUnit.ReadyState that is either Ok or a dialog-and-exit state carrying a
' MessageBoxContent to show. initAU has to run first, because it stores the resource manager that
' every later step reads its message and title strings from. The other steps check the environment
' (COM registration, profile, account type, HTML resource file, busy application), prepare Outlook
' (emptying the working folder, starting the application, closing dialog boxes and JALRALOR
' windows), and capture or clear user state such as MRU registry values and explorer folder and
' view into a UserParameters passed ByRef. Each step wraps unexpected exceptions in a
' WindowsApplicationException tagged with its own enuExceptionNumber.
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace My.Component
    ''' <summary>
    ''' A static holder of pre-init steps: it is NotInheritable and its constructor is private, so
    ''' callers only use the Shared members.
    ''' </summary>
    Friend NotInheritable Class PreInit

        ''' <summary>
        ''' These helper instances are created once per type and shared by every call.
        ''' isCorrectAccount declares its own local Common and SaveParamUser its own local Registry,
        ''' and those locals hide these fields inside those methods, since VB names are
        ''' case-insensitive.
        ''' </summary>
        Private Shared common As New Tools.Common
        Private Shared jalralorManager As New Tools.JalralorFolderManager()
        Private Shared dialogBox As New Tools.DialogBox()
        Private Shared Registry As New Tools.Registry

#Region "Constructeur"

        ''' <summary>
        ''' Private so that no instance is ever created; all members are Shared.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Constante"

        ''' <summary>
        ''' Liste des différents constantes pour la préinitialisation
        ''' </summary>
        ''' <remarks></remarks>
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Each value is assigned to WindowsApplicationException.ErrorNumber by the matching
            ''' method's generic catch block, so a caller can tell which pre-init step failed.
            ''' </summary>
            PreInit_InitAU_Error = 74541687
            PreInit_CommonTasks_Error = 74541688
            PreInit_SaveParamUser_Error = 74541689
            PreInit_isDialogBoxClosed_Error = 74541690
            PreInit_FinalTasks_Error = 74541691
            PreInit_SaveRegistryValues_Error = 74541692
            PreInit_IsValidApplication_Error = 74541693
            PreInit_IsHtmlFileExist_Error = 74541694
            PreInit_isCorrectAccount_Error = 74541695
        End Enum

#End Region

#Region "Méthodes communes"

        ''' <summary>
        ''' Teste le type de compte de messagerie courant. Le type de compte EAS n'est pas supporté.
        ''' </summary>
        ''' <returns>bloque ou autorise la livraison d'une question en fonction du type de compte de messagerie</returns>
        ''' <remarks></remarks>
        Friend Shared Function isCorrectAccount() As AssignedUnit.ReadyState
            ' This local instance hides the shared common field for this method, so the account
            ' type is read through a fresh Tools.Common.
            Dim common As New Tools.Common
            Dim dialogBoxContent As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("PreInit", "isCorrectAccount")
            Try
                ' Only the EAS account type is rejected. Every other value returned by
                ' getCurrentAccountType falls through to Ok.
                If common.getCurrentAccountType() = Tools.Common.enuAccountType.EAS Then

                    dialogBoxContent = New MessageBoxContent()
                    dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_G")
                    dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    dialogBoxContent.Buttons = MessageBoxButtons.OK
                    dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                    Trace.TraceInformation("Retour : ShowDialogAndExit")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, dialogBoxContent)
                End If
                Trace.TraceInformation("Retour : Ok")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "isCorrectAccount")
                Throw
            Catch globalException As Exception
                ' A WindowsApplicationException raised lower down is rethrown unchanged by the
                ' catch above, so it keeps its own message and number. Anything else is wrapped
                ' here with this method's error number, and the original exception is kept as the
                ' inner exception.
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.", "isCorrectAccount", " pour le test du type de compte Outlook"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "isCorrectAccount")
                exception.ErrorNumber = enuExceptionNumber.PreInit_isCorrectAccount_Error
                Throw exception
            End Try
        End Function

        ''' <summary>
        ''' Initialiser l'AU
        ''' </summary>
        ''' <param name="resources">resources de l'AU</param>
        ''' <returns>état d'initialisation de l'AU</returns>
        ''' <remarks></remarks>
        Friend Shared Function initAU(resources As V1.AssignedUnit.ResourceManager) As AssignedUnit.ReadyState

            TraceHelp.DebutTrace("PreInit", "initAU")

            Try

                ' Stores the manager globally. Every GetStringValue call in the other methods goes
                ' through it, so they depend on this running first.
                My.Component.Resources.AuResources = resources
                Trace.TraceInformation("Retour : Ok")


                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "initAU")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.", "initAU", " pour la préinitialisation d'une AU"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "initAU")
                exception.ErrorNumber = enuExceptionNumber.PreInit_InitAU_Error
                Throw exception
            End Try

        End Function

        ''' <summary>
        ''' récupération des tâches communes
        ''' </summary>
        ''' <param name="processName">nom de l'application à créer</param>
        ''' <param name="paths">classe de gestion des répertoires</param>
        ''' <returns>état d'initialisation de l'AU</returns>
        ''' <remarks></remarks>
        Friend Shared Function CommonTasks(processName As String, paths As Paths) As AssignedUnit.ReadyState

            Dim dialogBoxContent As MessageBoxContent = Nothing

            TraceHelp.DebutTrace("PreInit", "CommonTasks")

            Try
                ' The working folder is emptied before anything else, so leftovers from a previous
                ' question cannot carry over even if the application check below fails.
                common.emptyTheFolder(paths.Workingfolder)

                ' Ok and NotConnected both leave the existing application as it is. Any other
                ' state makes the code start a new one.
                Select Case ApplicationManager.IsApplicationAlive()
                    Case ApplicationManager.EnuApplicationSate.Ok, ApplicationManager.EnuApplicationSate.NotConnected

                    Case Else
                        ' The presence of a test.txt file in the source folder decides which
                        ' creation method is used: CreateNewApplicationByProcess if the file
                        ' exists, CreateNewApplication otherwise.
                        Dim fileToReadInfo As New FileInfo(Path.Combine(paths.SourceFilePath, "test.txt"))
                        If fileToReadInfo.Exists Then
                            ApplicationManager.CreateNewApplicationByProcess(processName)
                        Else
                            ApplicationManager.CreateNewApplication(processName)
                        End If
                End Select


                ' The connected-profile check runs only when automaticProfil returns False. A
                ' missing connection then blocks the question with General_Message_H.
                If Not Registry.automaticProfil() Then
                    If Not common.isProfilConnected() Then
                        dialogBoxContent = New MessageBoxContent()
                        dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_H")
                        dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        dialogBoxContent.Buttons = MessageBoxButtons.OK
                        dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                        Trace.TraceInformation("Retour : ShowDialogAndExit")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, dialogBoxContent)
                    End If
                End If

                Trace.TraceInformation("Retour : Ok")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.", "CommonTasks", " pour la préinitialisation d'une AU"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                exception.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Throw exception
            End Try
        End Function

        ''' <summary>
        ''' Saves the find/replace settings, then moves the MRU registry values into userParameters
        ''' and deletes them from the registry. Unlike SaveParamUser, it does not read the explorer
        ''' state, and it does clear the MRU values afterwards.
        ''' </summary>
        Friend Shared Sub SaveRegistryValues(ByRef userParameters As UserParameters)
            Dim mruKey As RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "SaveRegistryValues")
            Try

                ' SaveFindReplace runs before the MRU key is opened, so the find/replace settings
                ' are saved even when no MRU key exists.
                Registry.SaveFindReplace(userParameters)
                mruKey = Registry.getMruRegKey()
                If mruKey IsNot Nothing Then
                    ' GetValue returns Nothing for a value name that is absent, and CType then
                    ' yields Nothing, so a missing MRU entry leaves that field Nothing rather than
                    ' failing.
                    userParameters.businessCardMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.businessCardMRU)), Array)
                    userParameters.contactMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.contactMRU)), Array)
                    userParameters.fileOpenMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.fileOpenMRU)), Array)
                    userParameters.insertMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.insertMRU)), Array)
                    userParameters.moveFolderMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.moveFolderMRU)), Array)
                    userParameters.newMailMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.newMailMRU)), Array)
                    userParameters.searchMRU = CType(mruKey.GetValue(Registry.getNameMruKey(Registry.eMruType.searchMRU)), Array)
                    ' The values are deleted only after all seven have been copied into
                    ' userParameters, so nothing is lost before it is captured.
                    Registry.deleteMruValues(mruKey)
                End If
                Trace.TraceInformation(String.Concat("Retour : ", "OK"))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la procédure Pre-Init.", "SaveRegistryValues", " pour la sauvegarde des paramètres utilisateur"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                exception.ErrorNumber = enuExceptionNumber.PreInit_SaveRegistryValues_Error
                Throw exception
            Finally
                ' The key is closed in Finally, so the registry handle is released on success and
                ' on both exception paths.
                If mruKey IsNot Nothing Then mruKey.Close()
            End Try
            TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
        End Sub

        ''' <summary>
        ''' Sauvegarde les paramètres user
        ''' </summary>
        ''' <param name="userParameters">classe de gestin des paramètres utilisateur</param>
        ''' <remarks></remarks>
        Friend Shared Sub SaveParamUser(ByRef userParameters As UserParameters)

            Dim calendarDates As Array
            Dim mruKey As RegistryKey = Nothing
            ' This local hides the shared Registry field for the whole method. Every registry. or
            ' Registry. reference below, including the eMruType accesses, resolves to this new
            ' instance.
            Dim registry As New Tools.Registry
            TraceHelp.DebutTrace("PreInit", "SaveParamUser")

            Try
                ' If Outlook has no explorer window, one is opened on the default Inbox and
                ' maximised, so that the folder, view and window state below can be read from it.
                If ApplicationManager.Application.Explorers.Count = 0 Then
                    Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = ApplicationManager.Application.Explorers.Add(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                    explorer.Display()
                    explorer.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
                End If

                ' The count is taken after the possible Add above. For example, with no explorers
                ' open at first, a successful Add makes this 1.
                userParameters.countExplorers = ApplicationManager.Application.Explorers.Count

                If ApplicationManager.Application.Explorers.Count > 0 Then
                    ' Explorers is a 1-based COM collection, so Explorers(1) is the first
                    ' explorer. Its folder fields are read only when it has a current folder, but
                    ' its window state is saved in either case.
                    If ApplicationManager.Application.Explorers(1).CurrentFolder Is Nothing = False Then
                        userParameters.activeFolderEntryId = ApplicationManager.Application.Explorers(1).CurrentFolder.EntryID
                        userParameters.activeFolderStoreId = ApplicationManager.Application.Explorers(1).CurrentFolder.StoreID
                        userParameters.currentDefaultFolderType = common.getCurrentDefaultFolder(ApplicationManager.Application.Explorers(1).CurrentFolder)
                        userParameters.currentViewName = ApplicationManager.Application.Explorers(1).CurrentFolder.CurrentView.Name

                        ' The calendar test and the displayed dates are taken from ActiveExplorer
                        ' rather than Explorers(1).
                        If TypeOf ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is Microsoft.Office.Interop.Outlook.CalendarView Then
                            calendarDates = CType(CType(ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, Microsoft.Office.Interop.Outlook.CalendarView).DisplayedDates, Array)
                            ' Only the first displayed date is kept. An empty DisplayedDates array
                            ' leaves currentViewCalendarDate unchanged.
                            If calendarDates.Length > 0 Then userParameters.currentViewCalendarDate = calendarDates.GetValue(0)
                            userParameters.currentViewCalendarMode = getCalendarViewMode()
                        End If
                    End If

                    userParameters.explorerWindowState = ApplicationManager.Application.Explorers(1).WindowState
                End If

                ' Here the MRU values are only copied into userParameters. They are not deleted,
                ' unlike in SaveRegistryValues.
                mruKey = registry.getMruRegKey()
                If mruKey IsNot Nothing Then
                    userParameters.businessCardMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.businessCardMRU)), Array)
                    userParameters.contactMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.contactMRU)), Array)
                    userParameters.fileOpenMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.fileOpenMRU)), Array)
                    userParameters.insertMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.insertMRU)), Array)
                    userParameters.moveFolderMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.moveFolderMRU)), Array)
                    userParameters.newMailMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.newMailMRU)), Array)
                    userParameters.searchMRU = CType(mruKey.GetValue(registry.getNameMruKey(Registry.eMruType.searchMRU)), Array)
                End If

                ' Whatever KeepOffline returns for a new four-element byte array is stored as
                ' keepOfflineValue.
                userParameters.keepOfflineValue = registry.KeepOffline(New Byte(3) {})
                Trace.TraceInformation(String.Concat("Retour : ", "OK"))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveParamUser")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la procédure Pre-Init.", "SaveParamUser", " pour la sauvegarde des paramètres utilisateur"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "SaveParamUser")
                exception.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Throw exception
            Finally
                If mruKey IsNot Nothing Then mruKey.Close()
            End Try
            TraceHelp.FinTrace("PreInit", "SaveParamUser")
        End Sub

        ''' <summary>
        ''' Permet de vérifier qu'aucune boite de dialogue n'est ouverte à l'ouverture du point
        ''' S'il y a une boite de dialogue ouverte, la question sera bloquée. Sinon on continue
        ''' </summary>
        ''' <returns>état d'initialisation de l'AU</returns>
        ''' <remarks></remarks>
        Friend Shared Function IsDialogBoxClosed() As AssignedUnit.ReadyState


            Dim dialogBoxContent As New MessageBoxContent()
            TraceHelp.DebutTrace("PreInit", "IsDialogBoxClosed")

            Try
                ' The process is looked up by the name held in the ApplicationProcessName
                ' resource. Only when it is found are the dialog boxes on ApplicationManager's
                ' process main window closed through closeExcludeDialogBox.
                If Not ApplicationManager.GetExistingProcess(Resources.AuResources.GetStringValue("ApplicationProcessName")) Is Nothing Then
                    dialogBox.closeExcludeDialogBox(ApplicationManager.getProcess().MainWindowHandle)
                End If

                ' The busy test comes after the closing attempt, so the question is blocked with
                ' General_Message_AL only if the application is still busy. The MessageBoxContent
                ' created above is filled only on this path.
                If Not ApplicationManager.getProcess Is Nothing Then
                    If ApplicationManager.IsApplicationBusy() = True Then
                        dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_AL")
                        dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        dialogBoxContent.Buttons = MessageBoxButtons.OK
                        dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                        Trace.TraceInformation("Retour : ShowDialogAndExit")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, dialogBoxContent)
                    End If
                End If

                Trace.TraceInformation("Retour : Ok")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction Pre-Init.", "IsDialogBoxClosed", " pour la vérification de la présence d'une boite de dialogue ouverte à l'ouverture du point"), globalException)
                exception.ErrorNumber = enuExceptionNumber.PreInit_isDialogBoxClosed_Error
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed")
                Throw exception
            End Try

        End Function

        ''' <summary>
        ''' Fermeture des fenêtres JALRALOR et suppression des valeurs MRU avant la livraison
        ''' </summary>
        ''' <returns>état d'initialisation de l'AU</returns>
        ''' <remarks></remarks>
        Friend Shared Function FinalTasks() As AssignedUnit.ReadyState

            Dim mruKey As RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "FinalTasks")
            Try

                ' JALRALOR windows are closed before the MRU values are cleared, just before the
                ' exercise is delivered.
                jalralorManager.closeAllJalralorWindows()

                ' The MRU key is opened only after the JALRALOR windows have been closed, and it
                ' is closed in Finally whichever path is taken.
                mruKey = Registry.getMruRegKey()

                Registry.deleteMruValues(mruKey)

                TraceHelp.FinTrace("PreInit", "FinalTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction Pre-Init.", "FinalTasks", " pour la finalisation du pre-init de la question"), globalException)
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                exception.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Throw exception
            Finally
                If mruKey IsNot Nothing Then mruKey.Close()
            End Try

        End Function

        ''' <summary>
        ''' Vérifie si l'application est installée sur le poste et si un profil est disponible.
        ''' </summary>
        ''' <returns>état d'initialisation de l'AU</returns>
        ''' <remarks></remarks>
        Friend Shared Function IsValidApplication() As AssignedUnit.ReadyState

            Dim dialogBoxContent As New MessageBoxContent()
            TraceHelp.DebutTrace("PreInit", "IsValidApplication")


            Try

                ' If the ProgID string "Outlook.Application.16" cannot be resolved to a COM type,
                ' the question is refused with an immediate-exit state and General_Message_E.
                If ComRegistry.ClassRegistry.GetTypeFromProgID("Outlook.Application.16") Is Nothing Then
                    dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_E")
                    dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    dialogBoxContent.Buttons = MessageBoxButtons.OK
                    dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, dialogBoxContent)
                End If

                ' When automaticProfil is False, a Nothing profile name returns
                ' ShowDialogAndImmediateExit. CommonTasks returns ShowDialogAndExit for the same
                ' message when the profile is not connected.
                If Not Registry.automaticProfil() Then
                    If Registry.getCurrentProfileName() Is Nothing Then
                        dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_H")
                        dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        dialogBoxContent.Buttons = MessageBoxButtons.OK
                        dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                        Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, dialogBoxContent)
                    End If
                End If

                Trace.TraceInformation("Retour : Ok")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste"), globalException)
                exception.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError(String.Concat("Error : ", exception.ToString))
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw exception
            End Try

        End Function

        Friend Shared Function IsHtmlFileExist(ByVal pathResource As String) As AssignedUnit.ReadyState

            Dim dialogBoxContent As New MessageBoxContent()
            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")

            Try

                ' The Uri constructor throws on a relative path or a null value, and the generic
                ' catch wraps that error with PreInit_IsHtmlFileExist_Error.
                Dim uri As New Uri(pathResource)
                If uri.Scheme = Uri.UriSchemeFile Then
                    Dim file As New FileInfo(uri.LocalPath)
                    If file.Exists = False Then

                        dialogBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_AZ")
                        dialogBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        dialogBoxContent.Buttons = MessageBoxButtons.OK
                        dialogBoxContent.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, dialogBoxContent)
                    End If
                End If
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch globalException As Exception
                Dim exception As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste"), globalException)
                exception.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", String.Concat("Error : ", exception.ToString))
                Throw exception
            End Try

        End Function

        ''' <summary>
        ''' Maps the pressed ribbon view control of the active explorer to an integer that
        ''' SaveParamUser stores as currentViewCalendarMode: DailyView gives 0, WorkWeek 4,
        ''' WeeklyView 1, MonthlyView 2, and none of them gives -1.
        ''' </summary>
        Private Shared Function getCalendarViewMode() As Integer
            TraceHelp.DebutTrace("PreInit", "getCalendarViewMode")
            ' The controls are tested in this order and the first pressed one wins. So if
            ' DailyView and WorkWeek were both reported as pressed, the result would be 0.
            If ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("DailyView") Then
                TraceHelp.FinTrace("PreInit", "getCalendarViewMode")
                Return 0
            ElseIf ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("WorkWeek") Then
                TraceHelp.FinTrace("PreInit", "getCalendarViewMode")
                Return 4
            ElseIf ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("WeeklyView") Then
                TraceHelp.FinTrace("PreInit", "getCalendarViewMode")
                Return 1
            ElseIf ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("MonthlyView") Then
                TraceHelp.FinTrace("PreInit", "getCalendarViewMode")
                Return 2
            Else
                TraceHelp.FinTrace("PreInit", "getCalendarViewMode")
                Return -1
            End If
        End Function

#End Region

    End Class

End Namespace
