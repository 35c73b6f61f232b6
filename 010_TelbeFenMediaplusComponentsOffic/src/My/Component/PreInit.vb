' Prepares and checks an Excel 2016 host before a plugin unit runs. The check functions each
' return a ReadyState: either Ok, or a warning MessageBoxContent paired with an exit, retry or
' skip mode for the caller to act on. CommonTasks reuses the Excel instance held by
' ApplicationManager, or starts a new one. Before starting one, it records the user's
' ScreenTipScheme registry value into ApplicationManager.currentUserRegkey and then forces that
' value to 0; once an instance is available it closes all workbooks. SaveUserParameters and
' HasSolver read ApplicationManager.Application, so it must already be set when they are called,
' and each method turns unexpected errors into a WindowsApplicationException carrying its own
' error number.
Imports TelbeFen.Mediaplus
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Automation
Imports System.Threading
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Reflection.Missing

Namespace My.Component
    Friend NotInheritable Class PreInit


#Region "Class constant definition"

        ''' <summary>
        ''' One error number per method, set on WindowsApplicationException.ErrorNumber only when
        ''' that method wraps an exception that is not already a WindowsApplicationException.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreInit_CommonTasks_Error = 64510105
            PreInit_SaveUserParameters_Error = 64510115
            PreInit_IsValidApplication_Error = 64510118
            PreInit_IsApplicationStarted_Error = 64510121
            PreInit_HasSolver_Error = 64510123
            PreInit_IsHtmlFileExist_Error = 64510124
        End Enum

#End Region


#Region "Class variables declaration"

        ''' <summary>
        ''' Shared, so its value outlives any single call and is the same for every AU101 instance;
        ''' CommonTasks sets it to the result of the process-based launch attempt.
        ''' </summary>
        Private Shared _isShellExec As Boolean

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Carries no state of its own: its property reads and writes the shared PreInit field, so
        ''' a value set through one instance is seen through every other instance and by later
        ''' calls.
        ''' </summary>
        Public Class AU101

            ''' <summary>
            ''' Reports whether the last launch in CommonTasks succeeded through
            ''' CreateNewApplicationByProcess; it stays unchanged when CommonTasks finds a running
            ''' instance or is called without a manager.
            ''' </summary>
            Public Property isShellExec() As Boolean
                Get
                    Return PreInit._isShellExec
                End Get
                Set(ByVal Value As Boolean)
                    PreInit._isShellExec = Value
                End Set
            End Property

        End Class

#End Region

#Region "Class functions aimed at triggering the PreInit sequence - It runs under a thread"

        ''' <summary>
        ''' This sub runs the step common to all the deliveries
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub CommonTasks(ByVal processName As String, Optional ByRef App101Manager As AU101 = Nothing)


            ' Every exit path below calls FinTrace with the same names, so start and end trace
            ' records stay paired even when an exception is rethrown.
            TraceHelp.DebutTrace("PreInit", "CommonTasks")
            ' The thread culture is captured before SetCurrentThreadCulture changes it. A new
            ' Excel instance is created only when IsApplicationAlive reports neither Ok nor
            ' NotVisible. In those two states the existing instance is reused, and the registry
            ' and user parameters are left untouched.
            Try


                'récupération du culture Info de start de l'application
                ApplicationManager.InitialCultureInfo = Thread.CurrentThread.CurrentCulture

                'Tester l'état de la variable Application => déjà instanciée?
                Dim iApplicationState As ApplicationManager.ApplicationSate = ApplicationManager.IsApplicationAlive()
                'Si application déjà start alors Pas instancier une application
                If iApplicationState <> ApplicationManager.ApplicationSate.Ok And Not iApplicationState = ApplicationManager.ApplicationSate.NotVisible Then

                    'récupérer les paramètres par défaut de l'utilisateur
                    ApplicationManager.currentUserRegkey = New UserParameters

                    'appel à la fonction de suvgarde les clés de la registry
                    SaveRegKey()
                    'appel à la fonction de modification des clés de la registry
                    ModifyRegKey()

                    'Start de l'application
                    'Si l'application est démarrée avec un AU au statut 101 
                    If Not (App101Manager Is Nothing) Then
                        ' With a manager supplied, the process-based launch is tried first and its
                        ' result is stored in the shared flag; only when it returns False does the
                        ' code fall back to CreateNewApplication, so exactly one instance is
                        ' requested.
                        App101Manager.isShellExec = ApplicationManager.CreateNewApplicationByProcess(processName)
                        If Not App101Manager.isShellExec Then
                            ApplicationManager.CreateNewApplication(processName)
                        End If
                    Else
                        ' No manager was passed (the optional ByRef argument defaults to Nothing),
                        ' so the process-based launch is never attempted and the shared flag keeps
                        ' its previous value.
                        ApplicationManager.CreateNewApplication(processName)
                    End If
                End If
                'modifie le current culture de Thread
                ApplicationManager.SetCurrentThreadCulture()

                'Fermeture de tous les documents
                For Each objWorkbook As Workbook In ApplicationManager.Application.Workbooks
                    ' Runs for a reused instance as well as a new one, so any workbook already
                    ' open in that instance is closed; Close is called with no SaveChanges
                    ' argument.
                    objWorkbook.Close()
                Next

            Catch WEx As WindowsApplicationException
                ' An exception that is already a WindowsApplicationException keeps its own error
                ' number and stack trace because it is rethrown with a bare Throw.
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw

            Catch ex As Exception
                ' Any other failure, including one from SaveRegKey or ModifyRegKey (they have no
                ' handler of their own), is wrapped with the original as inner exception and given
                ' the CommonTasks error number.
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction CommonTasks du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw WEx
            End Try
            ' Reached only when the Try block completes without an exception.
            TraceHelp.FinTrace("PreInit", "CommonTasks")

        End Sub

#End Region

#Region "Class function aimed at triggering the PreInit sequence - Monothread"


        ''' <summary>
        ''' This function verifies and retrieves the original office file path of the user
        ''' </summary>
        ''' <returns>Return the UserParameterts</returns>
        ''' <remarks></remarks>
        Friend Overloads Shared Function SaveUserParameters() As UserParameters

            ' Snapshots the current default file path and the comment indicator setting into a new
            ' UserParameters and returns it; nothing is stored here, so the caller must keep the
            ' result. If ApplicationManager.Application is Nothing, the resulting error is wrapped
            ' with the SaveUserParameters number.
            Dim userParam As New UserParameters
            TraceHelp.DebutTrace("PreInit", "SaveUserParameters")
            Try
                userParam.InitialDefaultFilePath = ApplicationManager.Application.DefaultFilePath
                userParam.CommentStatus = ApplicationManager.Application.DisplayCommentIndicator

                ' The "OK" label marks the success path in the trace; the failure paths below
                ' close the trace without a label.
                TraceHelp.FinTrace("PreInit", "SaveUserParameters", "OK")
                Return userParam

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveUserParameters")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction SaveUserParameters du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_SaveUserParameters_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace("PreInit", "SaveUserParameters")
                Throw WEx

            Finally


            End Try

        End Function

        ''' <summary>
        ''' Save the initial Key value in the Registry
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub SaveRegKey()

            ' Opens the Office 16.0 Toolbars key under HKEY_CURRENT_USER read-only. A missing key
            ' or a missing ScreenTipScheme value leaves DisplayToolTips as UserParameters set it.
            ' ApplicationManager.currentUserRegkey must already be assigned, which CommonTasks
            ' does just before calling this.
            Dim regkey As RegistryKey = Nothing

            ' Ouvrir la clé en lecture seulement
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")

            If Not (regkey Is Nothing) Then
                If Not (regkey.GetValue("ScreenTipScheme") Is Nothing) Then
                    ' The existence check above means the "0" default is not used here; the stored
                    ' value is converted to its string form.
                    ApplicationManager.currentUserRegkey.DisplayToolTips = regkey.GetValue("ScreenTipScheme", "0").ToString()
                End If
                regkey.Close()
            End If
        End Sub

        ''' <summary>
        ''' This function displays ToolTips at the process start
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub ModifyRegKey()

            ' Must run after SaveRegKey so the prior value is recorded before it is overwritten.
            ' The key is opened writable, and the value is written only if it already exists, so a
            ' user without ScreenTipScheme gets no new value created.
            Dim regkey As RegistryKey = Nothing

            ' Ouvrir la clé en écriture
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars", True)

            If Not (regkey Is Nothing) Then
                If Not (regkey.GetValue("ScreenTipScheme") Is Nothing) Then
                    ' Written as a DWord 0 whatever the previous type or content was; the previous
                    ' content survives only in currentUserRegkey.DisplayToolTips.
                    regkey.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
                End If
                regkey.Close()
            End If
        End Sub

        ''' <summary>
        ''' This sub verifies that the version of the Office host application is compatible with the plugin
        ''' </summary>
        ''' <returns>A ReadyState</returns>
        ''' <remarks></remarks>
        Friend Overloads Shared Function IsValidApplication(ByVal resources As V1.ResourceManager) As ReadyState
            ' Runs two checks in order and stops at the first failure. Both failures yield
            ' ShowDialogAndImmediateExit and differ only in the message resource key. A fresh
            ' MessageBoxContent is built for the second failure, so nothing from the first branch
            ' carries over.
            Dim msgBoxContentAu As New MessageBoxContent
            Dim officeReg As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("PreInit", "IsValidApplication")
            Try
                ' The first check needs the version-specific COM ProgID to be registered; a
                ' Nothing type means that ProgID could not be resolved on this machine.
                If ComRegistry.ClassRegistry.GetTypeFromProgID("Excel.Application.16") Is Nothing Then
                    'Message
                    msgBoxContentAu.Message = resources.GetStringValue("General_Message_E")
                    'Titre
                    msgBoxContentAu.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    'Bouton
                    msgBoxContentAu.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    'Icon
                    msgBoxContentAu.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBoxContentAu)
                Else
                    'Vérifie Si L'application est installé en version 2016 '
                    officeReg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Excel")

                    ' Only the existence of the per-user Excel 16.0 key is tested; no value under
                    ' it is read, and the key is closed as soon as it is found.
                    If officeReg Is Nothing Then
                        'Turbo error 1
                        msgBoxContentAu = New MessageBoxContent
                        msgBoxContentAu.Message = resources.GetStringValue("General_Message_H")
                        msgBoxContentAu.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        msgBoxContentAu.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        msgBoxContentAu.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                        TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBoxContentAu)
                    Else
                        officeReg.Close()
                    End If
                End If

                ' Ok is returned only when both the ProgID and the registry key were found.
                TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsValidApplication du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw WEx

            Finally
            End Try


        End Function

        ''' <summary>
        ''' This function verifies that the host application cannot be started if an Application object (approved Office component) is already instantiated
        ''' </summary>
        ''' <returns>A ReadyState</returns>
        ''' <remarks></remarks>
        Friend Overloads Shared Function IsApplicationStarted(ByVal resources As V1.ResourceManager) As ReadyState
            ' Searches for a window whose class is XLMAIN, the class used by Excel's main window,
            ' passing an empty title. A nonzero handle means an instance is already running, and
            ' the caller is asked to show the message and start the sequence again rather than
            ' exit.
            Dim msgBoxContentAu As New MessageBoxContent
            Dim dialogBox As New DialogBox

            TraceHelp.DebutTrace("PreInit", "IsApplicationStarted")
            Try
                If dialogBox.findHwndWindow("", "XLMAIN") <> IntPtr.Zero Then
                    'Message
                    msgBoxContentAu.Message = resources.GetStringValue("General_Message_F")
                    'Titre
                    msgBoxContentAu.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    'Bouton
                    msgBoxContentAu.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    'Icon
                    msgBoxContentAu.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                    TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBoxContentAu)
                End If

                TraceHelp.FinTrace("PreInit", "IsApplicationStarted", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsApplicationStarted")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_IsApplicationStarted_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace("PreInit", "IsApplicationStarted")
                Throw WEx

            Finally

            End Try


        End Function

        ''' <summary>
        ''' This function verifies that the Solver exists
        ''' </summary>
        ''' <returns>A ReadyState</returns>
        ''' <remarks></remarks>
        Friend Overloads Shared Function HasSolver(ByVal resources As V1.ResourceManager) As ReadyState
            ' The warning message is built before the search because both failure outcomes below
            ' return the same content.
            Dim msgBoxContentAu As MessageBoxContent = Nothing
            Dim solverObject As AddIn = Nothing

            TraceHelp.DebutTrace("PreInit", "HasSolver")
            Try
                'test l'existence du Solver '
                msgBoxContentAu = New MessageBoxContent

                'Message
                msgBoxContentAu.Message = resources.GetStringValue("General_Message_Q")
                'Titre
                msgBoxContentAu.Title = resources.GetStringValue("MessageBox_Title_Warning")
                'Bouton
                msgBoxContentAu.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                'Icon
                msgBoxContentAu.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                ' AddIns2 is a 1-based COM collection, hence 1 To Count; with a count of 0 the
                ' body never runs and solverObject stays Nothing. Names are compared after
                ' ToLower, so "Solver.XLAM" matches, and the loop stops at the first match.
                For indexComplement As Integer = 1 To CType(ApplicationManager.Application.AddIns2.Count, Integer)
                    If (ApplicationManager.Application.AddIns2(indexComplement).Name.ToLower() = "solver.xlam") Then
                        solverObject = CType(ApplicationManager.Application.AddIns2(indexComplement), AddIn)
                        Exit For
                    End If
                Next

                'pas de solver installé '
                If (solverObject Is Nothing) Then
                    TraceHelp.FinTrace("PreInit", "HasSolver", "ShowDialogAndExit")
                    ' The add-in is not listed at all, so the caller is told to show the message
                    ' and exit.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, msgBoxContentAu)
                End If

                ' Always true at this point, since the Nothing case has already returned.
                If Not (solverObject Is Nothing) Then
                    If Not solverObject.IsOpen Then
                        'charger le solver '
                        Try
                            ' Setting Installed to False and then True makes Excel reload an
                            ' add-in that is listed but not open. A COMException from either
                            ' assignment becomes ShowDialogAndGoToNextAU rather than an error,
                            ' while any other exception reaches the outer handler.
                            solverObject.Installed = False
                            solverObject.Installed = True

                        Catch comException As COMException
                            TraceHelp.FinTrace("PreInit", "HasSolver", "ShowDialogAndGoToNextAU")
                            Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, msgBoxContentAu)
                        End Try
                    End If

                End If

                TraceHelp.FinTrace("PreInit", "HasSolver", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "HasSolver")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction HasSolver du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_HasSolver_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace("PreInit", "HasSolver")
                Throw WEx

            Finally
                ' Runs on every path, including the early returns, dropping this method's
                ' reference to the COM add-in object.
                solverObject = Nothing
            End Try


        End Function


        ''' <summary>
        ''' Returns True when GetResponse completes within 100000 milliseconds (100 seconds). Any
        ''' exception raised during the request makes it return False. The Uri is built before the
        ''' Try, so a malformed address throws to the caller instead of returning False.
        ''' </summary>
        Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean
            Dim urlTocheck As Net.WebRequest = Net.WebRequest.Create(New Uri(sUrlPath))

            Try
                urlTocheck.Timeout = 100000
                urlTocheck.GetResponse()
            Catch ex As Exception
                Return False
            Finally
                urlTocheck = Nothing
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Cette fonction verifie si le ficher HTML associé à AU existe
        ''' </summary>
        ''' <returns>A ReadyState</returns>
        ''' <remarks></remarks>
        Friend Overloads Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As V1.ResourceManager) As ReadyState
            Dim msgBoxContentAu As New MessageBoxContent

            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")
            Try

                ' A relative or malformed path makes the Uri constructor throw; the exception is
                ' wrapped below with the IsHtmlFileExist error number.
                Dim urlSource As New Uri(sPathResource)

                ' verifier si l'URL est en mode File : doit exister '
                If urlSource.Scheme = Uri.UriSchemeFile Then
                    ' LocalPath turns the file URI into an operating-system path, with escaped
                    ' characters decoded, before the existence test.
                    Dim fileTemp As System.IO.FileInfo = New System.IO.FileInfo(urlSource.LocalPath)

                    ' verifier que le fichier HTML existe : si n'est pas le cas alerter et quitter '
                    If (fileTemp.Exists = False) Then
                        msgBoxContentAu.Message = resources.GetStringValue("General_Message_AZ")
                        msgBoxContentAu.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        msgBoxContentAu.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        msgBoxContentAu.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                        TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgBoxContentAu)
                    End If

                End If

                ' Also reached for any non-file scheme such as http, because only file URIs are
                ' checked; a remote page is not probed here.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsHtmlFileExist du PreInit", ex)
                WEx.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Unlike the other methods, this handler writes the error text through the third
                ' FinTrace argument instead of Trace.TraceError.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & WEx.ToString())
                Throw WEx
            End Try

        End Function

#End Region

    End Class

End Namespace
