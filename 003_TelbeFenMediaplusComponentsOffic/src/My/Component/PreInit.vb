' Prepares and checks an Excel 2013 host before a plugin's assigned unit runs, through a
' non-inheritable class of shared members. The prerequisite checks each return a ReadyState:
' either Ok, or a warning MessageBoxContent paired with a state telling the caller how to proceed.
' They cover COM registration and the user's Excel registry key, the absence of a running Excel
' main window, the Solver add-in, and an existing local HTML resource. CommonTasks starts Excel
' through ApplicationManager when it is not already running, first capturing the ScreenTipScheme
' registry value and then forcing it to 0, and afterwards empties the open workbooks. Every
' non-private method passes WindowsApplicationException through unchanged, wraps any other
' exception in one with its own error number, and brackets its work with TraceHelp start and end
' traces.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Net
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Forms
Namespace My.Component

    Friend NotInheritable Class PreInit


#Region "Friend Class & Enum"
        ''' <summary>
        ''' Tells the caller of CommonTasks whether Excel was started by process; its property reads
        ''' and writes the shared field _isShellExec of PreInit, so every instance sees the same
        ''' value.
        ''' </summary>
        Public Class AU101

            Public Property isShellExec() As Boolean
                Get
                    Return _isShellExec
                End Get
                Set(ByVal value As Boolean)
                    _isShellExec = value
                End Set
            End Property


        End Class

#End Region

        ''' <summary>
        ''' Obtention d'un objet Applicatif Excel
        ''' </summary> 
        ''' <param name="processName"></param> 
        ''' <remarks></remarks>
        Friend Shared Sub CommonTasks(ByVal processName As String, Optional ByRef App101Manager As AU101 = Nothing)
            ' Loop variable for the workbook-closing pass at the end, declared here so it can be
            ' set to Nothing after each Close.
            Dim objExcelObject As Microsoft.Office.Interop.Excel.Workbook = Nothing
            TraceHelp.DebutTrace("PreInit", "CommonTasks")
            Try
                ' The thread culture is captured before SetCurrentThreadCulture replaces it below,
                ' so the original stays available through ApplicationManager.InitialCultureInfo.
                ApplicationManager.InitialCultureInfo = Thread.CurrentThread.CurrentCulture
                ' Only a state other than Ok and NotVisible triggers a launch; an instance that is
                ' running but hidden is reused as is.
                Dim State As ApplicationManager.ApplicationSate = ApplicationManager.IsApplicationAlive()
                'Lancement de l'application lors de sa toute 1ère utilisation
                If State <> ApplicationManager.ApplicationSate.Ok And State <> ApplicationManager.ApplicationSate.NotVisible Then

                    ' A fresh UserParameters must be in place before SaveRegKey writes
                    ' DisplayToolTips into it, otherwise that call would dereference Nothing.
                    ApplicationManager.currentUserRegkey = New UserParameters
                    ' Order matters: the current ScreenTipScheme is read before ModifyRegKey
                    ' overwrites it with 0, so the user's setting survives in currentUserRegkey.
                    SaveRegKey()
                    ModifyRegKey()

                    ' With a manager, the process-based start is tried first and its result is
                    ' recorded in isShellExec; when it reports False, CreateNewApplication is used
                    ' instead. Without a manager only CreateNewApplication runs.
                    If Not App101Manager Is Nothing Then
                        App101Manager.isShellExec = ApplicationManager.CreateNewApplicationByProcess(processName)
                        If Not App101Manager.isShellExec Then
                            ApplicationManager.CreateNewApplication(processName)
                        End If
                    Else
                        ApplicationManager.CreateNewApplication(processName)
                    End If

                End If
                'Mise en place de la culture définie dans le regedit (IHM)
                ApplicationManager.SetCurrentThreadCulture()

                'On vide les classeurs existant s'il y en a
                For Each objExcelObject In ApplicationManager.Application.Workbooks
                    ' Each workbook already open in the instance is closed so the plugin starts
                    ' from an Excel with no workbooks.
                    objExcelObject.Close()
                    objExcelObject = Nothing
                Next
            Catch ex As WindowsApplicationException
                ' Exceptions already of the project type are rethrown unchanged after ending the
                ' trace, keeping their own error number.
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped with the CommonTasks error number, logged through
                ' Trace.TraceError and thrown.
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction CommonTasks du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & myError.ToString)
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw myError
            End Try
            ' Reached only on success; each catch ends the trace itself before throwing, so the
            ' end trace is written once per call.
            TraceHelp.FinTrace("PreInit", "CommonTasks")
        End Sub

        ''' <summary>
        ''' Sauvegarder les Paramètres utilisateurs dans un objet UserParameters (répertoire par défaut des fichiers, Affichage des commentaires)
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Shared Function SaveUserParameters() As UserParameters
            ' Copies the Excel instance's default file path and comment indicator display mode
            ' into a new UserParameters so the caller can keep the initial values; the registry is
            ' not touched, and ApplicationManager.Application must already exist.
            Dim UserParameters As New UserParameters
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "SaveUserParameters")
            Try
                UserParameters.InitialDefaultFilePath = ApplicationManager.Application.DefaultFilePath
                UserParameters.CommentStatus = ApplicationManager.Application.DisplayCommentIndicator
                TraceHelp.FinTrace("PreInit", "SaveUserParameters", "OK")
                Return UserParameters
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveUserParameters")
                Throw
            Catch ex As Exception
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction SaveUserParameters du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_SaveUserParameters_Error
                Trace.TraceError("Error : " & myError.ToString)
                TraceHelp.FinTrace("PreInit", "SaveUserParameters")
                Throw myError
            Finally
                regkey = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Stores the Office 15.0 ScreenTipScheme value from the current user's hive as a string in
        ''' ApplicationManager.currentUserRegkey.DisplayToolTips; when the key or the value is
        ''' absent nothing is stored and DisplayToolTips keeps what the new UserParameters holds.
        ''' </summary>
        Private Shared Sub SaveRegKey()
            Dim regkey As RegistryKey = Nothing
            ' Opened read-only; OpenSubKey returns Nothing for a missing key, which skips the
            ' whole step.
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
            If Not regkey Is Nothing Then
                If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                    ApplicationManager.currentUserRegkey.DisplayToolTips = regkey.GetValue("ScreenTipScheme", "0").ToString
                End If
                regkey.Close()
            End If
        End Sub

        ''' <summary>
        ''' Sets ScreenTipScheme to DWORD 0 under the Office 15.0 Toolbars key only when the value
        ''' already exists; a missing key or value is left absent rather than created.
        ''' </summary>
        Private Shared Sub ModifyRegKey()
            Dim regkey As RegistryKey = Nothing

            ' The second argument True opens the key writable, which SetValue needs.
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
            If Not regkey Is Nothing Then
                If Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                    regkey.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                regkey.Close()
            End If
        End Sub

#Region "Vérification des Pre-requis"

        ''' <summary>
        ''' Vérifie l'existence de l'application Excel  (verison 2013)
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Shared Function IsValidApplication(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            ' Two checks in order, both failing with ShowDialogAndImmediateExit: first the Excel
            ' 15 ProgID must resolve to a type, then the current user must have an Office 15.0
            ' Excel registry key.
            Dim messageBox As New MessageBoxContent
            TraceHelp.DebutTrace("PreInit", "IsValidApplication")
            Dim regkey As RegistryKey = Nothing
            Try
                ' A Nothing result means no Excel 2013 COM class was found, and the registry key
                ' is then not checked at all.
                If ComRegistry.ClassRegistry.GetTypeFromProgID("Excel.Application.15") Is Nothing Then
                    With messageBox
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")

                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBox)
                End If

                ' The key is opened only to test its presence and is closed right away when found.
                regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Excel")
                If regkey Is Nothing Then
                    messageBox = New MessageBoxContent
                    With messageBox
                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBox)

                Else
                    regkey.Close()
                End If

                TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw
            Catch ex As Exception
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction IsValidApplication du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " & myError.ToString)
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw myError
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que l'application Excel ne soit pas déjà lancée (un processus Excel ne doit pas exister dans le gestionnaire de tâche
        ''' ) 
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Shared Function IsApplicationStarted(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            ' Detects a running Excel by looking up a window of class XLMAIN, the Excel main
            ' window class; any result other than Nothing returns ShowDialogAndStartAgain with
            ' message General_Message_F, otherwise Ok.
            Dim messageBox As New MessageBoxContent
            Dim dlgbox As New DialogBox
            TraceHelp.DebutTrace("PreInit", "IsApplicationStarted")
            Try
                If dlgbox.findHwndWindow("", "XLMAIN") <> Nothing Then
                    With messageBox
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
                End If

                TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsApplicationStarted")
                Throw
            Catch ex As Exception
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_IsApplicationStarted_Error
                Trace.TraceError("Error : " & myError.ToString)
                TraceHelp.FinTrace("PreInit", "IsApplicationStarted")
                Throw myError
            End Try
        End Function

        ''' <summary>
        ''' Vérifie la présence de l'Xin Solver (module complémentaire d'Excel pour les calculs mathématiques)
        ''' ) 
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Shared Function HasSolver(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As ReadyState
            ' Searches the add-ins of the running Excel instance, so
            ' ApplicationManager.Application must already be set, as after CommonTasks.
            Dim messageBox As MessageBoxContent = Nothing
            Dim addSolver As Microsoft.Office.Interop.Excel.AddIn = Nothing

            TraceHelp.DebutTrace("PreInit", "HasSolver")
            Try
                ' The same warning message is built up front and serves both the missing and the
                ' failed-load outcomes.
                messageBox = New MessageBoxContent
                With messageBox
                    .Message = resources.GetStringValue("General_Message_Q")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                ' AddIns2 is one-based like other Excel collections; the search stops at the first
                ' add-in whose lowercased name is solver.xlam, so a name such as Solver.XLAM also
                ' matches.
                For i As Integer = 1 To ApplicationManager.Application.AddIns2.Count
                    If ApplicationManager.Application.AddIns2(i).Name.ToLower = "solver.xlam" Then
                        addSolver = ApplicationManager.Application.AddIns2(i)
                        Exit For
                    End If
                Next

                If addSolver Is Nothing Then
                    TraceHelp.FinTrace("PreInit", "HasSolver", "ShowDialogAndExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, messageBox)
                Else
                    ' A found add-in that is already open needs nothing more; one not yet open is
                    ' loaded by switching Installed off and then on.
                    If Not addSolver Is Nothing AndAlso addSolver.IsOpen = False Then
                        Try
                            addSolver.Installed = False
                            addSolver.Installed = True
                        Catch ex As System.Runtime.InteropServices.COMException
                            ' A COM failure while toggling returns ShowDialogAndGoToNextAU instead
                            ' of propagating, unlike a missing add-in, which gives
                            ' ShowDialogAndExit; any other exception type reaches the outer
                            ' handlers.
                            TraceHelp.FinTrace("PreInit", "HasSolver", "ShowDialogAndGoToNextAU")
                            Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, messageBox)
                        End Try
                    End If
                End If

                TraceHelp.FinTrace("PreInit", "HasSolver", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "HasSolver")
                Throw
            Catch ex As Exception
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction HasSolver du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_HasSolver_Error
                Trace.TraceError("Error : " & myError.ToString)
                TraceHelp.FinTrace("PreInit", "HasSolver")
                Throw myError
            Finally
                addSolver = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reports whether a request to the URL produces a response: True once GetResponse returns,
        ''' False for any exception it raises, including HTTP error statuses, which HttpWebRequest
        ''' surfaces as WebException.
        ''' </summary>
        Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean

            Dim Request As Net.WebRequest
            Dim Response As Net.WebResponse
            ' The Uri is built outside the Try, so a malformed string throws to the caller instead
            ' of returning False.
            Dim url As New Uri(sUrlPath)
            Request = Net.HttpWebRequest.Create(url)
            Try
                ' Timeout is in milliseconds, so a request waits up to 100 seconds.
                Request.Timeout = 100000
                Response = Request.GetResponse()
            Catch ex As Exception
                Return False
            Finally
                url = Nothing
                Request = Nothing
                Response = Nothing
            End Try

            Return True

        End Function

        ''' <summary>
        ''' Vérifie l'existence du fichier html utilisé par l'application (le chemin est récupéré dans le fichier de configuration de l'AU)
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As ReadyState
            ' Only file-scheme URIs are checked: when LocalPath names no existing file it returns
            ' ShowDialogAndImmediateExit with message General_Message_AZ, and any other scheme,
            ' such as http, returns Ok unchecked.
            Dim messageBox As New MessageBoxContent
            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")
            Try
                ' A plain path such as C:\res\page.html parses as a file URI whose LocalPath gives
                ' the same path back; a string that is no valid absolute URI throws here and is
                ' wrapped with the IsHtmlFileExist error number.
                Dim myUri As New Uri(sPathResource)
                If myUri.Scheme = Uri.UriSchemeFile Then

                    If Not New IO.FileInfo(myUri.LocalPath).Exists Then
                        With messageBox
                            .Message = resources.GetStringValue("General_Message_AZ")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBox)
                    End If
                End If

                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch ex As Exception
                Dim myError As New WindowsApplicationException("Une erreur est survenue dans la fonction IsHtmlFileExist du PreInit", ex)
                myError.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Unlike the other methods, the error text goes into the closing trace entry
                ' rather than through Trace.TraceError.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & myError.ToString)
                Throw myError
            End Try
        End Function
#End Region

#Region "Variables"
        ''' <summary>
        ''' Détermine si le Shell.Exec a été exécuté
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared _isShellExec As Boolean
#End Region

#Region "Friend Enum"
        ''' <summary>
        ''' One error number per method, set on the WindowsApplicationException built by that
        ''' method's general catch, so a logged error points to the method that failed.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreInit_CommonTasks_Error = 12361144
            PreInit_SaveUserParameters_Error = 12361145
            PreInit_IsValidApplication_Error = 12361146
            PreInit_IsApplicationStarted_Error = 12361012
            PreInit_HasSolver_Error = 12361147
            PreInit_IsHtmlFileExist_Error = 12361148

        End Enum
#End Region

    End Class
End Namespace
