' Prepares Word before an assigned unit starts. Each check returns a ReadyState that tells the
' caller either to go on (Ok) or to show a prepared MessageBoxContent and then exit or start
' again. IsValidApplication checks that the Word COM class and the user's registry keys exist, and
' IsApplicationStarted stops the start while any WINWORD process runs. CommonTasks saves and then
' changes some user registry values before it has ApplicationManager create Word, and it closes
' the documents Word has open. SaveUserParameters needs ApplicationManager.Application to be set
' already, because it copies Word's user settings and sets the SQL security value. Each Friend
' method rethrows a WindowsApplicationException unchanged and wraps any other exception in one
' that carries that method's own error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32

Namespace My.Component
''' <summary>
''' Holds only shared members, so callers use it without creating an instance.
''' </summary>
Friend NotInheritable Class PreInit

    ''' <summary>
    ''' Méthode de préinitialisation pour le lancement de l'application office
    ''' </summary>
    Friend Shared Function IsApplicationStarted(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        ' Déclaration des variables
        Dim ProcessData As List(Of Process)
        Dim messageBoxData As MessageBoxContent = Nothing

        ' DebutTrace opens the trace, and each Return and Throw below is preceded by a matching
        ' FinTrace.
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ProcessData = New List(Of Process)
            ProcessData.AddRange(Process.GetProcessesByName("WINWORD"))
            ' Refreshes each Process object in the snapshot so that its cached information is read
            ' again.
            ProcessData.ForEach(AddressOf updateProcess)
            ' Any running WINWORD process gives ShowDialogAndStartAgain with a warning, whoever
            ' started it, and zero processes gives Ok.
            If Process.GetProcessesByName("WINWORD").Length > 0 Then
                Try
                    ' Tries to bring the first Word process to the foreground. Any exception from
                    ' AppActivate is swallowed, so the warning is still returned when activation
                    ' fails.
                    AppActivate(Process.GetProcessesByName("WINWORD")(0).Id)
                Catch ex As Exception
                End Try

                ' The caller displays the message from the General_Message_I and
                ' MessageBox_Title_Warning resource strings, and this method only fills the box.
                messageBoxData = New MessageBoxContent
                With messageBoxData
                    .Message = resources.GetStringValue("General_Message_I")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxData)
            Else
                FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            ' Rethrows a WindowsApplicationException from deeper calls as it is, so its own error
            ' number is kept and it is not wrapped twice.
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this method's error number and logged before it is
            ' thrown.
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsApplicationStarted_Error
            Trace.TraceError("Error : " & ewa.ToString)
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Refresh le process passé en paramétre
    ''' </summary>
    Private Shared Sub updateProcess(ByVal process As Process)
        process.Refresh()
    End Sub

    ''' <summary>
    ''' Méthode de préinitialisation "commune". 
    ''' Ferme tous les documents ouverts et Créer une instance de l'application office 
    ''' </summary>
    Friend Shared Function CommonTasks(ByVal processName As String, ByVal resources As V1.ResourceManager, Optional ByRef App101Manager As AU101 = Nothing) As AssignedUnit.ReadyState
        Dim currentDoc As Document = Nothing
        Dim enuApplicationState As ApplicationManager.EnuApplicationSate
        Dim isShellExec As Boolean = False
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ApplicationManager.SetThreadLanguage()
            ' Gives DialogBox the same resource manager, so dialogs shown later read their strings
            ' from it.
            DialogBox.getResources = resources
            If Not App101Manager Is Nothing Then isShellExec = True
            enuApplicationState = ApplicationManager.IsApplicationAlive
            ' Registry work and creation happen only when IsApplicationAlive reports a state other
            ' than Ok. A fresh UserParameters gets the current values from SaveRegKey before
            ' ModifyRegKey overwrites them, and the two calls must stay in this order or the
            ' changed values would be the ones recorded.
            If enuApplicationState <> ApplicationManager.EnuApplicationSate.Ok Then
                ApplicationManager.currentUserRegkey = New UserParameters
                SaveRegKey()
                ModifyRegKey()
                ' The presence of App101Manager only chooses which creation method of
                ' ApplicationManager runs, and the object itself is not read here.
                If Not App101Manager Is Nothing Then
                    ApplicationManager.CreateNewApplicationByProcess(processName)
                Else
                    ApplicationManager.CreateNewApplication(processName)
                End If
            End If
            ' When no application object exists, no documents are touched and the method still
            ' returns Ok.
            If Not ApplicationManager.Application Is Nothing Then
                ' Closes every open document with Word's default Close arguments, and the loop
                ' variable is cleared after each one.
                For Each currentDoc In ApplicationManager.Application.Documents
                    ' Fermer tous les documents ouverts
                    currentDoc.Close()
                    currentDoc = Nothing
                Next
            End If
        Catch ex As WindowsApplicationException
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " & ewa.ToString)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw ewa
        End Try
        FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' Ok is the only state this method returns, and failures arrive as exceptions.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Sauvegarde les paramétres utilisateur de word
    ''' </summary>
    Friend Shared Function SaveUserParameters(ByVal resources As V1.ResourceManager) As UserParameters
        Dim userParameters As New UserParameters
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ' Reads from ApplicationManager.Application, so a call before Word is created fails,
            ' and the failure is wrapped with PreInit_SaveUserParameters_Error.
            userParameters.InitialDefaultFilePath = ApplicationManager.Application.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath)
            userParameters.UserAddress = ApplicationManager.Application.UserAddress
            userParameters.UserName = ApplicationManager.Application.UserName
            userParameters.UserInitials = ApplicationManager.Application.UserInitials

            ' The key is opened writable because SQLSecurityCheck is overwritten below. When the
            ' key is missing, the registry step is skipped and SqlSecurity keeps the default that
            ' UserParameters gives it.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word\Options", True)

            If Not regKey Is Nothing Then
                ' Records the previous value, and "-1" marks that the value was absent. For
                ' example, a stored 1 gives SqlSecurity "1", while a missing value gives "-1".
                If Not regKey.GetValue("SQLSecurityCheck") Is Nothing Then
                    userParameters.SqlSecurity = regKey.GetValue("SQLSecurityCheck", "0").ToString
                Else
                    userParameters.SqlSecurity = "-1"
                End If
                ' Sets the value to a DWord 0 whether or not it existed before, so the recorded
                ' value is the only copy of the user's setting.
                regKey.SetValue("SQLSecurityCheck", "0", RegistryValueKind.DWord)
                regKey.Close()
            End If

            ' Read last, after the registry key has been closed, and only the object is returned,
            ' so the registry change stays in place.
            userParameters.MailingLabelDefaultLabelName = ApplicationManager.Application.MailingLabel.DefaultLabelName
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "userParameters")
            Return userParameters
        Catch ex As WindowsApplicationException
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
            Trace.TraceError("Error : " & ewa.ToString)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_SaveUserParameters_Error
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Réduire, agrandir l'application
    ''' </summary>
    Private Shared Sub ReduceAndMaximize()
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ' Makes Word visible first, because a hidden window cannot be minimized and then
            ' maximized.
            If Not CBool(ApplicationManager.Application.Visible) Then ApplicationManager.Application.Visible = True
            ' Réduction puis agrandissement de l'application
            ' Permet d'éviter les "bugs" sur l'affichage du full screen
            ApplicationManager.getProcess.Refresh()
            ' Refresh drops the cached process information, and the 100 ms pause comes before
            ' MainWindowHandle is read again from the refreshed process.
            Threading.Thread.Sleep(100)
            Dim Hd As IntPtr = ApplicationManager.getProcess.MainWindowHandle
            ' The two calls go through the Win32 ShowWindow declared at the end of the class, and
            ' their return values are ignored.
            ShowWindow(Hd, enuWindowShowStyle.ShowMinimized)
            ShowWindow(Hd, enuWindowShowStyle.ShowMaximized)
        Catch ex As WindowsApplicationException
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_ReduceAndMaximize_Error
            ' trace
            Trace.TraceError("Error : " & ewa.ToString)
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw ewa
        End Try
        FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Vérifie les cléfs de registres de word
    ''' </summary>
    Friend Shared Function IsValidApplication(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        ' Déclaration des variables
        Dim messageBoxData As New MessageBoxContent
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim regKey1 As Microsoft.Win32.RegistryKey = Nothing
        ' Trace
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' Runs three checks in order, and the first failure wins. The Word.Application.15 ProgID
        ' must resolve (General_Message_E), the Word 15.0 key must exist under HKCU
        ' (General_Message_H), and the key named by var_registryPath_UserInfo must hold UserName
        ' (also General_Message_H).
        Try
            ' Test de la version de l'application
            If ComRegistry.ClassRegistry.GetTypeFromProgID("Word.Application.15") Is Nothing Then
                messageBoxData = New MessageBoxContent
                With messageBoxData
                    .Message = resources.GetStringValue("General_Message_E")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndImmediateExit")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxData)
            End If
            ' Opened read-only, because only its presence is checked.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word")
            If regKey Is Nothing Then
                messageBoxData = New MessageBoxContent
                With messageBoxData
                    .Message = resources.GetStringValue("General_Message_H")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndImmediateExit")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxData)
            End If
            ' Each key is closed before the next one is opened or the method returns.
            regKey.Close()
            ' The path comes from the resource file rather than the code, so it can differ between
            ' resource sets.
            regKey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_UserInfo"))
            ' OrElse keeps GetValue from running on Nothing, and a key that exists without a
            ' UserName value fails the same way as a missing key.
            If regKey1 Is Nothing OrElse regKey1.GetValue("UserName") Is Nothing Then
                ' Closes the key on the failure path too, when it was opened.
                If Not regKey1 Is Nothing Then regKey1.Close()
                messageBoxData = New MessageBoxContent
                With messageBoxData
                    .Message = resources.GetStringValue("General_Message_H")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndImmediateExit")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxData)
            End If
            regKey1.Close()
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode IsValidApplication de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " & ewa.ToString)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a request to the URL gets a response, sent with the current Windows
    ''' credentials. Any exception from GetResponse gives False.
    ''' </summary>
    Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean
        ' The Uri and the request are built outside the Try, so a malformed string, or a scheme
        ' that HttpWebRequest cannot be cast from, throws to the caller instead of returning
        ' False.
        Dim urlToCheck As New Uri(sUrlPath)
        Dim objRequestPage As Net.HttpWebRequest = CType(System.Net.HttpWebRequest.Create(urlToCheck), Net.HttpWebRequest)
        Dim objResponsePage As System.Net.WebResponse
        ' Debut du trace
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' Permettre d'avoir un temps de connexion supérieur à 2sec
        Try
            objRequestPage.UseDefaultCredentials = True
            ' The timeout is 10000 ms, or 10 seconds, for the whole response.
            objRequestPage.Timeout = 10000
            ' GetResponse throws WebException for error statuses such as 404 and on timeout, so
            ' those cases return False.
            objResponsePage = objRequestPage.GetResponse
        Catch ex As Exception
            ' Fin de trace sans succès
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return False
        Finally
            ' Finally runs on both the False and True paths before the method returns.
            urlToCheck = Nothing
            objRequestPage = Nothing
            objResponsePage = Nothing
        End Try
        FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return True
    End Function

    ''' <summary>
    ''' Vérifie l'existence du fichier ressource
    ''' </summary>
    ''' <param name="sPathResource">Chemin du fichier ressource</param>
    Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
        ' Created up front and filled only when a local file is missing.
        Dim messageBoxData As New MessageBoxContent
        Dim url As Uri
        DebutTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ' A string that is not an absolute URI makes the Uri constructor throw, and that is
            ' wrapped with PreInit_IsHtmlFileExist_Error.
            url = New Uri(sPathResource)
            If url.Scheme = Uri.UriSchemeFile Then
                Dim file As New System.IO.FileInfo(url.LocalPath)
                If Not file.Exists Then
                    With messageBoxData
                        .Message = resources.GetStringValue("General_Message_AZ")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxData)
                End If
            End If

            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim ewa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
            ewa.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
            ' The error text goes into the closing trace here rather than into Trace.TraceError.
            FinTrace("PreInit", System.Reflection.MethodInfo.GetCurrentMethod.Name, "Error : " & ewa.ToString)
            Throw ewa
        End Try
    End Function

    ''' <summary>
    ''' Enregistre les registres de l'utilisateur dans un objet
    ''' </summary>
    Private Shared Sub SaveRegKey()
        ' Writes into ApplicationManager.currentUserRegkey, which CommonTasks assigns just before
        ' the call, and both keys are opened read-only.
        Dim regkey As Microsoft.Win32.RegistryKey = Nothing
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
        If Not regkey Is Nothing Then
            ' When ScreenTipScheme is absent, DisplayToolTips keeps its default, while an absent
            ' DisableBootToOfficeStart is recorded as "0".
            If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                ApplicationManager.currentUserRegkey.DisplayToolTips = regkey.GetValue("ScreenTipScheme", "0").ToString
            End If
            regkey.Close()
        End If
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Word\Options")
        If Not regkey Is Nothing Then
            If Not regkey.GetValue("DisableBootToOfficeStart") Is Nothing Then
                ApplicationManager.currentUserRegkey.disableBootToOfficeStart = regkey.GetValue("DisableBootToOfficeStart").ToString
            Else
                ApplicationManager.currentUserRegkey.disableBootToOfficeStart = "0"
            End If
            regkey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Modifie les clés nécessaires 
    ''' </summary>
    Private Shared Sub ModifyRegKey()
        ' Mirrors SaveRegKey with writable keys. ScreenTipScheme is set to 0 only when it already
        ' exists.
        Dim regkey As Microsoft.Win32.RegistryKey = Nothing
        'Modification des clés dans la base de registre
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
        If Not regkey Is Nothing Then
            If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                regkey.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
            End If
            regkey.Close()
        End If

        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Word\Options", True)
        If Not regkey Is Nothing Then
            ' Written as a DWord 0 even when the value was absent, so the value is created if
            ' needed.
            regkey.SetValue("DisableBootToOfficeStart", 0, RegistryValueKind.DWord)
            regkey.Close()
        End If
    End Sub

    ''' <summary>
    ''' The values are the Win32 ShowWindow nCmdShow codes, passed as integers through the
    ''' declaration below.
    ''' </summary>
    Private Enum enuWindowShowStyle As Integer
        Hide = 0
        ShowNormal = 1
        ShowMinimized = 2
        ShowMaximized = 3
    End Enum

    ''' <summary>
    ''' Each code is put on the WindowsApplicationException thrown by the method of the same name,
    ''' so callers can tell which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        PreInit_CommonTasks_Error = 22372750
        PreInit_SaveUserParameters_Error = 22372751
        PreInit_ReduceAndMaximize_Error = 22372753
        PreInit_IsValidApplication_Error = 22372754
        PreInit_IsHtmlFileExist_Error = 22372755
        PreInit_IsApplicationStarted_Error = 22372516
    End Enum

    ''' <summary>
    ''' The property reads and writes the outer class's shared _isShellExec field, so every AU101
    ''' instance sees the same value.
    ''' </summary>
    Public Class AU101

        Public Property isShellExec As Boolean
            Get
                Return _isShellExec
            End Get
            Set(value As Boolean)
                _isShellExec = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Shared storage behind AU101.isShellExec, one value for the whole application domain.
    ''' </summary>
    Private Shared _isShellExec As Boolean

    ''' <summary>
    ''' Auto lets the runtime choose the ANSI or Unicode entry point of user32, and the enum
    ''' argument is passed as its underlying Integer.
    ''' </summary>
    Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As enuWindowShowStyle) As Boolean

End Class
End Namespace
