Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.InteropServices
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports System.Threading

Namespace My.Component
''' <summary>
''' Stateless helpers apart from the two shared fields; every method is Shared and each returns a
''' ReadyState or throws a WindowsApplicationException.
''' </summary>
Friend NotInheritable Class PreInit

#Region "ENUMS"
    ''' <summary>
    ''' Enumeration of unique exception number.
    ''' </summary>
    ''' <remarks>No hardcoding.</remarks>
    ''' <history>
    ''' /!\ Never modify existing value. => Add value to increase code stability.
    ''' </history>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction PreInit.CommonTasks
        ''' </summary>
        PreInit_CommonTasks_Error = 74522423

        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction PreInit.SaveUserParameters
        ''' </summary>
        PreInit_SaveUserParameters_Error = 74522424

        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction PreInit.ReduceAndMaximize
        ''' </summary>
        PreInit_ReduceAndMaximize_Error = 74522425

        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction PreInit.IsValidApplication
        ''' </summary>
        PreInit_IsValidApplication_Error = 74522426

        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction PreInit.IsHtmlFileExist
        ''' </summary>
        PreInit_IsHtmlFileExist_Error = 74522427

        ''' <summary>
        ''' CATCH - Une erreur est survenue dans la fonction preInit.IsApplicationStarted
        ''' </summary>
        PreInit_IsApplicationStarted_Error = 74522428
    End Enum
#End Region

#Region "ATTRIBUTS"
    ''' <summary>
    ''' Shared, so every AU101 instance reads and writes this same flag and path; the last AU101
    ''' constructed sets sourceFilePath for all of them.
    ''' </summary>
    Private Shared _isShellExec As Boolean
    Private Shared _sourceFilePath As String
#End Region

#Region "CLASS AU101"
    Public Class AU101

        ''' <summary>
        ''' In this case it is necessary to return if application was started by Win Explorer or from a Shell command.
        ''' </summary>
        ''' <history>In case one document is open and the sdk_mds_reply_file launched, Word freeze. 
        ''' it need to re-init the Word application in case there is doucment open and the script work fine
        ''' the isShellExec is set a TRUE in order to be re-init in PrintingTask.actionOnApplicationAccessCompleted()
        ''' </history>
        Public Property isShellExec() As Boolean
            Get
                Return _isShellExec
            End Get
            Set(ByVal value As Boolean)
                _isShellExec = value
            End Set
        End Property

        Public ReadOnly Property sourceFilePath() As String
            Get
                Return _sourceFilePath
            End Get
        End Property

        Public Sub New(ByVal path As String)
            ' Overwrites the shared path seen by every existing AU101, not just this one.
            _sourceFilePath = path
        End Sub
    End Class
#End Region

#Region "Windows API"
    ''' <summary>
    ''' ShowWindow API: Minimize or maximize the window.
    ''' </summary>
    ''' <param name="hwnd">Window handle.</param>
    ''' <param name="nCmdShow">Windows style.</param>
    ''' <returns>Boolean.</returns>
    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As enuWindowShowStyle) As Boolean
    End Function

    ''' <summary>
    ''' Windows Style.
    ''' </summary>
    Private Enum enuWindowShowStyle As Integer
        ''' <summary>
        ''' These values must equal the Win32 SW_HIDE, SW_SHOWNORMAL, SW_SHOWMINIMIZED and
        ''' SW_SHOWMAXIMIZED constants because they are passed straight to ShowWindow.
        ''' </summary>
        Hide = 0
        ShowNormal = 1
        ShowMinimized = 2
        ShowMaximized = 3
    End Enum
#End Region

#Region "Méthodes spécifique à cet assembly"
    ''' <summary>
    ''' Vérifier si Word est déjà lancé 
    ''' </summary>
    ''' <param name="resources">Resource manager.</param>
    ''' <returns>ReadyState.</returns>
    ''' <remarks>S'il est en cours d'exécution, certains paramétrages peuvent être impossibles à réaliser.</remarks>
    Friend Shared Function IsApplicationStarted(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim messageShow As MessageBoxContent = Nothing

        ' Debut du Trace
        TraceHelp.DebutTrace("PreInit", "IsApplicationStarted")

        Try
            'Le pointeur us ne disparaît pas au cours de l’édition d’un document dans Word.
            Dim listProcess As New List(Of Process)
            ' Refresh discards the cached information held by each Process object.
            listProcess.AddRange(Process.GetProcessesByName("WINWORD"))
            listProcess.ForEach(AddressOf updateProcess)

            ' Any running WINWORD process triggers the warning and ShowDialogAndStartAgain,
            ' whichever document it holds.
            If Process.GetProcessesByName("WINWORD").Length > 0 Then
                Try
                    ' Brings the first Word process forward before the warning shows; a failure is
                    ' ignored so the warning is still returned.
                    AppActivate(Process.GetProcessesByName("WINWORD")(0).Id)
                Catch ex As Exception
                    '8294 - surcharge de la popup de warning
                End Try
                messageShow = New MessageBoxContent
                messageShow.Message = resources.GetStringValue("General_Message_I")
                messageShow.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageShow.Buttons = MessageBoxButtons.OK
                messageShow.Icon = MessageBoxIcon.Exclamation

                ' Fin du Trace
                TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageShow)
            End If

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsApplicationStarted")

            ' A WindowsApplicationException is rethrown unwrapped so its own ErrorNumber survives;
            ' any other exception is wrapped with this method's number.
            Throw

        Catch ex As Exception
            ' - Ajout de la notion d'erreur dans le trace
            Dim ewa As New WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
            ' These numbers identify the failing method to callers and must keep their existing
            ' values.
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsApplicationStarted_Error
            Trace.TraceError("Error : " + ewa.ToString())

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsApplicationStarted")

            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Update Process
    ''' </summary>
    ''' <param name="process">Processus that identify in ProcessArray </param>
    Private Shared Sub updateProcess(ByVal process As Process)
        process.Refresh()
    End Sub

    ''' <summary>
    ''' Common tasks prior to openning and executing a macro on a Word document
    ''' </summary>
    ''' <param name="processName">Word mutex process name</param>
    ''' <param name="resources">Resource manager</param>
    Friend Shared Function CommonTasks(ByVal processName As String, ByVal resources As V1.ResourceManager, Optional ByRef App101Manager As AU101 = Nothing) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace("PreInit", "CommonTasks")

        Try
            'le PluginCoreSRV fonctionne dans un thread différent qui par défaut a un 'CurrentCulture' et 'CurrentUICulture' = "fr-CA" pour sa part, 
            'et donc, pour la préinitialisation de PreInit.CommonTasks car elle est invoquée par l'appel d'une AU
            'C'est un objet technique et Word gère le multi Langues
            '7451 - Cette méthode force le langue du thread à 'en-US'
            ApplicationManager.SetThreadLanguage()

            ' Set before anything below may show a dialog that reads these resources.
            DialogBox.getResources = resources

            ' Tester si l'application n'est pas déjà lancée ou pas en cours d'initialisation
            If ApplicationManager.IsApplicationAlive() <> ApplicationManager.EnuApplicationSate.Ok Then
                ' Save Regkey data
                ApplicationManager.currentUserRegkey = New UserParameters
                ' SaveRegKey must run before ModifyRegKey, or the values recorded in
                ' currentUserRegkey would be the overwritten ones; both write into the
                ' UserParameters object assigned just above and run before a new Word instance is
                ' created.
                SaveRegKey()
                ModifyRegKey()

                If Not App101Manager Is Nothing Then

                    'Test si le fichier de test existe
                    Dim testFileExist As FileInfo = New FileInfo(Path.Combine(App101Manager.sourceFilePath, "test.txt"))

                    ' If test.txt is absent under sourceFilePath, Word is created through
                    ' CreateNewApplicationByProcess; if it is present, or no AU101 is passed,
                    ' CreateNewApplication is used.
                    If Not testFileExist.Exists Then
                        'c'est le premier lancement, le Shell Executable n'est pas au bon endroit
                        ApplicationManager.CreateNewApplicationByProcess(processName)
                    Else
                        ApplicationManager.CreateNewApplication(processName)
                    End If
                Else
                    ApplicationManager.CreateNewApplication(processName)
                End If
            End If

            ' Every open document is closed so the task starts on an empty Documents collection;
            ' when the alive check was Ok, this is the only step taken on the existing instance.
            If Not ApplicationManager.Application Is Nothing Then
                For Each item As Microsoft.Office.Interop.Word.Document In ApplicationManager.Application.Documents
                    item.Close()
                Next
            End If

        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "CommonTasks")

            Throw

        Catch ex As Exception
            ' Ajout de la notion d'erreur dans le trace
            Dim ewa As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)

            Trace.TraceError("Error : " + ewa.ToString())
            ewa.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "CommonTasks")
            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa
        End Try

        ' Fin du Trace
        TraceHelp.FinTrace("PreInit", "CommonTasks")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Stockage des paramètres utilisateur de Word
    ''' </summary>
    ''' <remarks>Les paramètres concernés sont utilisés plus loin pour libérer ou mettre en place des paramètres avant/après chaque tâche</remarks>
    ''' <returns>Paramètres utilisateur</returns>
    Friend Shared Function SaveUserParameters(ByVal resources As V1.ResourceManager) As UserParameters
        Dim userParams As New UserParameters
        Dim regKey As RegistryKey = Nothing

        ' Début du Trace
        TraceHelp.DebutTrace("PreInit", "SaveUserParameters")

        ' Requires ApplicationManager.Application to exist already; a Nothing reference fails here
        ' and is wrapped with the SaveUserParameters error number.
        Try
            ' Default file path
            userParams.InitialDefaultFilePath = ApplicationManager.Application.Options.DefaultFilePath(Microsoft.Office.Interop.Word.WdDefaultFilePath.wdDocumentsPath)
            ' Reinit properties affected by test switches (HKEY_CURRENT_USER/Software/Microsoft/Word/Options)
            userParams.UserAddress = ApplicationManager.Application.UserAddress
            userParams.UserName = ApplicationManager.Application.UserName
            userParams.UserInitials = ApplicationManager.Application.UserInitials
            ' Opened writable because SQLSecurityCheck is written below; if the key is missing,
            ' SqlSecurity keeps its UserParameters default and nothing is written.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_Word_Options"), True)
            ' Protection SQL
            If Not regKey Is Nothing Then
                ' "-1" records that SQLSecurityCheck was absent, which cannot be told apart from a
                ' stored "0" otherwise; the original is read before the value is forced to 0
                ' below.
                If Not regKey.GetValue("SQLSecurityCheck") Is Nothing Then
                    userParams.SqlSecurity = regKey.GetValue("SQLSecurityCheck", "0").ToString()
                Else
                    userParams.SqlSecurity = "-1"
                End If

                regKey.SetValue("SQLSecurityCheck", "0", RegistryValueKind.DWord)
                regKey.Close()
            End If

            ' Sauvegarde du modèle d'étiquette
            userParams.MailingLabelDefaultLabelName = ApplicationManager.Application.MailingLabel.DefaultLabelName

            userParams.WarnBeforeSavingPrintingSendingMarkup = ApplicationManager.Application.Options.WarnBeforeSavingPrintingSendingMarkup

            TraceHelp.FinTrace("PreInit", "SaveUserParameters", "userParameters")
            Return userParams
        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "SaveUserParameters")

            Throw

        Catch ex As Exception
            ' Ajout de la notion d'erreur dans le trace
            Dim ewa As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
            Trace.TraceError("Error : " + ewa.ToString())
            ewa.ErrorNumber = enuExceptionNumber.PreInit_SaveUserParameters_Error

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "SaveUserParameters")

            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Permet de réduire puis d'agrandir l'application Word pour régler le pb de l'application qui reste en grand dans la barre des tâche.
    ''' </summary>
    Private Shared Sub ReduceAndMaximize()
        ' Début du Trace
        TraceHelp.DebutTrace("PreInit", "ReduceAndMaximize")

        Try
            ' A hidden Word window has no main window handle, so MainWindowHandle would return
            ' zero.
            If ApplicationManager.Application.Visible = False Then
                ApplicationManager.Application.Visible = True
            End If

            ' Process caches MainWindowHandle, so Refresh is needed to read it after the window is
            ' shown; the 100 ms sleep gives the window time to appear.
            ApplicationManager.getProcess.Refresh()
            Thread.Sleep(100)

            Dim handle As IntPtr = ApplicationManager.getProcess.MainWindowHandle
            ' Minimize must come before maximize; the final state is maximized.
            ShowWindow(handle, enuWindowShowStyle.ShowMinimized)
            ShowWindow(handle, enuWindowShowStyle.ShowMaximized)

        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")

            Throw

        Catch ex As Exception
            Dim ewa As New WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_ReduceAndMaximize_Error
            Trace.TraceError("Error : " + ewa.ToString())

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")

            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa
        End Try

        ' Fin du Trace
        TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")
    End Sub

    ''' <summary>
    ''' Vérification de l'existance de Word sur le poste
    ''' </summary>
    ''' <param name="resources">Objet contenant l'ensemble des variables du plugin - Permet de lire dans la langue du système</param>
    ''' <remarks>Si non, Quit AU avec message d'arret du script</remarks>
    Friend Shared Function IsValidApplication(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim wordType As Type
        Dim messageShow As New MessageBoxContent
        Dim regKey As RegistryKey = Nothing
        Dim regKey2 As RegistryKey = Nothing

        ' Debut du Trace
        TraceHelp.DebutTrace("PreInit", "IsValidApplication")

        Try
            ' Recherche de la présence de l'application
            wordType = ComRegistry.ClassRegistry.GetTypeFromProgID("Word.Application.16")
            If wordType Is Nothing Then
                messageShow = New MessageBoxContent
                messageShow.Message = resources.GetStringValue("General_Message_E") ' Message comme quoi l'application n'existe pas 
                messageShow.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageShow.Buttons = MessageBoxButtons.OK
                messageShow.Icon = MessageBoxIcon.Exclamation

                ' Fin du Trace
                TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageShow)
            Else
                ' Recherche de l'existance de la clef de registre nécessaire au bon fonctionnement de la macro
                ' La clef de Word qui détermine le fait qu'il est lancé pour la première fois
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Word")
                ' The Word key under HKEY_CURRENT_USER must exist for this user before any task
                ' runs.
                If regKey Is Nothing Then
                    messageShow = New MessageBoxContent
                    messageShow.Message = resources.GetStringValue("General_Message_H") ' Message comme quoi la clé de registre n'existe pas 
                    messageShow.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageShow.Buttons = MessageBoxButtons.OK
                    messageShow.Icon = MessageBoxIcon.Exclamation

                    ' Fin du Trace
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageShow)
                Else
                    ' The first key is closed before the second is opened; regKey2 is closed on
                    ' both paths when it was opened.
                    regKey.Close()
                    regKey2 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_UserInfo"))
                    ' A missing UserInfo key and a missing UserName value give the same
                    ' General_Message_H as a missing Word key.
                    If regKey2 Is Nothing OrElse regKey2.GetValue("UserName") Is Nothing Then
                        ' Pas de réel userInfo donc html impossible à génerer
                        If Not regKey2 Is Nothing Then regKey2.Close()
                        messageShow = New MessageBoxContent
                        messageShow.Message = resources.GetStringValue("General_Message_H")
                        messageShow.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        messageShow.Buttons = MessageBoxButtons.OK
                        messageShow.Icon = MessageBoxIcon.Exclamation

                        ' Fin du Trace
                        TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageShow)
                    Else
                        regKey2.Close()
                        ' Fin du Trace
                        TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If
        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsValidApplication")
            Throw

        Catch ex As Exception
            ' - Ajout de la notion d'erreur dans le trace
            Dim ewa As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode IsValidApplication de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " + ewa.ToString())
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsValidApplication")

            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa

        End Try
    End Function

    ''' <summary>
    ''' Vérifier si l'url existe.
    ''' </summary>
    ''' <param name="sUrlPath">Nom de l'url à vérifier.</param>
    ''' <returns>True si elle existe False sinon.</returns>
    Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean
        ' Created before the Try, so a malformed sUrlPath throws UriFormatException to the caller
        ' instead of returning False.
        Dim oHttpReq As HttpWebRequest = DirectCast(WebRequest.Create(New Uri(sUrlPath)), HttpWebRequest)

        ' Début du Trace
        TraceHelp.DebutTrace("PreInit", "urlExist")

        Try
            oHttpReq.UseDefaultCredentials = True
            ' 10000 ms, which is 10 seconds before the request is treated as failed.
            oHttpReq.Timeout = 10000
            ' Any failure, including a WebException for a 404 status or a timeout, falls into the
            ' Catch and yields False.
            oHttpReq.GetResponse()

        Catch ex As Exception
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "urlExist")
            Return False

        Finally
            oHttpReq = Nothing

        End Try

        ' Fin du Trace
        TraceHelp.FinTrace("PreInit", "urlExist")
        Return True
    End Function

    ''' <summary>
    ''' Test si le fichier considéré existe
    ''' </summary>
    ''' <param name="sPathResource">Chemin de la ressource à tester</param>
    ''' <param name="resources">Resources du plugin - Permet de lire dans la langue du système</param>
    ''' <returns>ReadyState => niveau d'erreur à renvoyer</returns>
    Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim oMsg As New MessageBoxContent

        ' Début du Trace
        TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")

        Try
            ' A path that is not a valid absolute URI throws here and is wrapped with the
            ' IsHtmlFileExist error number.
            Dim sourceFileUri As Uri = New Uri(sPathResource)

            ' Only file-scheme URIs are checked on disk; any other scheme returns Ok without a
            ' check. For example, "C:\docs\a.htm" parses as a file URI whose LocalPath is
            ' "C:\docs\a.htm".
            If sourceFileUri.Scheme = Uri.UriSchemeFile AndAlso Not New FileInfo(sourceFileUri.LocalPath).Exists Then
                ' Message comme quoi l'application n'existe pas 
                oMsg.Message = resources.GetStringValue("General_Message_AZ")
                oMsg.Title = resources.GetStringValue("MessageBox_Title_Warning")
                oMsg.Buttons = MessageBoxButtons.OK
                oMsg.Icon = MessageBoxIcon.Exclamation

                ' Fin du Trace
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, oMsg)
            End If

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")

            Throw

        Catch ex As Exception
            ' Ajout de la notion d'erreur dans le trace
            Dim ewa As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error

            ' Fin du Trace
            TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " + ewa.ToString())

            ' On lance pas l'exception WindowsApplication avant d'avoir déclenché l'événement contenant le message d'erreur 
            ' car celui-ci n'est plus affichable depuis ce thread car on quitte le plugin
            Throw ewa
        End Try
    End Function

    ''' <summary>
    '''  Save RegKey Data
    ''' </summary>
    Private Shared Sub SaveRegKey()
        Dim regkey As RegistryKey = Nothing

        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")
        If Not regkey Is Nothing Then
            ' When ScreenTipScheme is absent, DisplayToolTips keeps its UserParameters default.
            If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                ApplicationManager.currentUserRegkey.DisplayToolTips = regkey.GetValue("ScreenTipScheme", "0").ToString()
            End If
            regkey.Close()
        End If

        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Word\Options")
        If Not regkey Is Nothing Then
            'Case where the value was alredy set by a user
            If Not regkey.GetValue("DisableBootToOfficeStart") Is Nothing Then
                ApplicationManager.currentUserRegkey.disableBootToOfficeStart = regkey.GetValue("DisableBootToOfficeStart").ToString()
            Else
                'Case when the value wasn't set by a user
                ApplicationManager.currentUserRegkey.disableBootToOfficeStart = "0"
            End If
            regkey.Close()
        End If
    End Sub

    ''' <summary>
    '''  Modify RegKey Data
    ''' </summary>
    Private Shared Sub ModifyRegKey()
        Dim regkey As RegistryKey = Nothing

        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars", True)
        If Not regkey Is Nothing Then
            ' ScreenTipScheme is only overwritten when it already exists, matching SaveRegKey,
            ' which only records it when present, so every changed value has a saved original.
            If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                regkey.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
            End If
            regkey.Close()
        End If

        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Word\Options", True)
        If Not regkey Is Nothing Then
            ' Written even when absent; SaveRegKey recorded "0" for that case. The path differs in
            ' case from the one above, which is harmless because registry key names are
            ' case-insensitive.
            regkey.SetValue("DisableBootToOfficeStart", 0, RegistryValueKind.DWord)
            regkey.Close()
        End If
    End Sub
#End Region

End Class
End Namespace
