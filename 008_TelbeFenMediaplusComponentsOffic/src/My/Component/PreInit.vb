' Pre-initialisation checks and settings for an Office Access component, exposed as shared
' methods. initAU stores the resource manager in the shared Resources.AuResources, which
' IsValidApplication and IsHtmlFileExist later read for their warning texts, so it has to be
' called before them. The check functions return a ReadyState that is either Ok or
' ShowDialogAndImmediateExit, the latter carrying a filled MessageBoxContent for the caller to
' display. The other methods read current-user registry values into a UserParameters object, write
' the trusted bar state back, or start the Access application when none is usable. Every method
' brackets its work with DebutTrace and FinTrace, rethrows WindowsApplicationException untouched,
' and wraps any other exception with a number from enuExceptionNumber.
Imports System.IO

Imports office = Microsoft.Office.Core
Imports Microsoft.Win32

Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace My.Component

    Friend NotInheritable Class PreInit

        Private Shared dialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.DialogBox
        ''' <summary>
        ''' Shared instance created once for the class; FinalTasks reads and writes the trusted bar
        ''' registry state through it.
        ''' </summary>
        Private Shared common As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common

        ''' <summary>
        ''' Error numbers set on the WindowsApplicationException that wraps an unexpected error,
        ''' named after the method that raised it, so the caller can tell which pre-init step
        ''' failed.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreInit_InitAU_Error = 44506811
            PreInit_CommonTasks_Error = 44506931
            PreInit_SaveParamUser_Error = 44506932
            PreInit_IsValidApplication_Error = 44506933
            PreInit_ReduceAndMaximize_Error = 44506934
            PreInit_HasSolverPlugin_Error = 44506935
            PreInit_IsHtmlFileExist_Error = 44506936
            PreInit_FinalTasks_Error = 44506937
            PreInit_SaveRegistryValues_Error = 54507036
        End Enum

        ''' <summary>
        ''' Copies the current user's ScreenTipScheme toolbar setting into
        ''' userParameters.ShowToolTips; nothing else in the object is touched.
        ''' </summary>
        Friend Shared Sub SaveRegistryValues(ByRef userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters)

            Dim registryKey As RegistryKey = Nothing

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "SaveRegistryValues")

            Try

                'on récupère l'état de la clé ScreenTipScheme
                registryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")

                ' When the Toolbars key does not exist, nothing is read and ShowToolTips keeps
                ' whatever value it already had.
                If registryKey IsNot Nothing Then

                    If registryKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                        ' The "0" default only matters if the value disappears between the two
                        ' reads; the value is stored in its string form, so a DWORD of 1 becomes
                        ' "1".
                        userParameters.ShowToolTips = registryKey.GetValue("ScreenTipScheme", "0").ToString()
                    End If

                    registryKey.Close()
                End If

                Trace.TraceInformation("Retour : OK")

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                Throw

            Catch ex As Exception
                ' Any other error is wrapped and tagged with this method's number. FinTrace is
                ' repeated in each catch because the FinTrace after End Try is reached only on
                ' success.
                Dim windowsExcep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Pre-Init.SaveRegistryValues pour la sauvegarde des paramètres registre de l'utilisateur", ex)
                Trace.TraceError("Error : " & windowsExcep.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                windowsExcep.ErrorNumber = enuExceptionNumber.PreInit_SaveRegistryValues_Error
                Throw windowsExcep
            End Try

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
        End Sub

        ''' <summary>
        ''' Records the resource manager for the whole component and reports the unit as ready.
        ''' </summary>
        Friend Shared Function initAU(ByVal resourceManager As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "initAU")

            Try

                'on récupère la le gestionnaire de ressources
                '-------------------------------------------
                Resources.AuResources = resourceManager

                Trace.TraceInformation("Retour : Ok")
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "initAU")
                ' Ok is the only result this function returns; the only other outcome is an
                ' exception.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "initAU")
                Throw

            Catch ex As Exception
                Dim windowsExcep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.initAU pour la préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " & windowsExcep.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "initAU")
                windowsExcep.ErrorNumber = enuExceptionNumber.PreInit_InitAU_Error
                Throw windowsExcep
            End Try
        End Function

        Friend Shared Sub CommonTasks()

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "CommonTasks")

            Try

                ' The state of the existing Access instance decides whether a new one has to be
                ' started.
                Dim va_enuApplicationState As ApplicationManager.EnuApplicationSate = ApplicationManager.IsApplicationAlive
                ' A running instance that is only hidden (NotVisible) counts as usable just like
                ' Ok; any other state leads to CreateNewApplication. Both comparisons are always
                ' evaluated because And does not short-circuit, which is harmless here.
                If va_enuApplicationState <> ApplicationManager.EnuApplicationSate.Ok And _
                   va_enuApplicationState <> ApplicationManager.EnuApplicationSate.NotVisible Then

                    ApplicationManager.CreateNewApplication()

                End If

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw

            Catch ex As Exception
                Dim windowsExcep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                windowsExcep.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & windowsExcep.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw windowsExcep

            End Try

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "CommonTasks")

        End Sub

        ''' <summary>
        ''' Reads the trusted bar registry state, keeps it in userparameters, and writes it back
        ''' unless it is NotVisible.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal userparameters As TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters)

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "FinalTasks")

            Try

                'Vérification de l'état de la barre de sécurisation
                '--------------------------------------------------
                userparameters.regTrustedBar_Value = common.getRegTrustedBarValue()

                ' Example: if the read state is NotVisible, no registry write happens; any other
                ' state is passed unchanged to setRegTrustedBarValue.
                If userparameters.regTrustedBar_Value <> TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common.regState.NotVisible Then
                    common.setRegTrustedBarValue(userparameters.regTrustedBar_Value)
                End If

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode FinalTasks du preinit d'une AU", ex)
                we.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Trace.TraceError("Error : " & we.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw we
            End Try

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "FinalTasks")

        End Sub

        ''' <summary>
        ''' Leaves userParameters unchanged; it only opens the trace and closes it with "OK".
        ''' </summary>
        Friend Shared Sub SaveParamUser(ByRef userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters)

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "SaveParamUser")

            Try

                ' The success trace is written inside the Try, so this method has no FinTrace
                ' after End Try.
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveParamUser", "OK")

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveParamUser")
                Throw

            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur", ex)
                we.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Trace.TraceError("Error : " & we.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "SaveParamUser")
                Throw we
            End Try

        End Sub

        ''' <summary>
        ''' Checks in order that Access is registered as a COM class and that its per-user registry
        ''' key exists; the first failing check decides the message shown.
        ''' </summary>
        Friend Shared Function IsValidApplication() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Dim content As New MessageBoxContent
            Dim registryKey As RegistryKey = Nothing
            Dim registryKey_15 As RegistryKey = Nothing

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "IsValidApplication")

            Try

                'on vérifie que l'application Access XXX est présente sur le poste
                '-----------------------------------------------------------------

                If ComRegistry.ClassRegistry.GetTypeFromProgID("Access.Application.15") Is Nothing Then

                    ' The ProgID lookup returned Nothing, taken to mean Access is not registered
                    ' on the machine. This check runs first, so its message is the one shown when
                    ' both conditions fail.
                    With content
                        .Message = Resources.AuResources.GetStringValue("General_Message_E")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With

                    TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")

                    Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, content))

                End If

                ' Second check: the per-user Access key under HKEY_CURRENT_USER must exist. A key
                ' that exists but holds no values still passes.
                registryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access")

                If registryKey Is Nothing Then

                    ' A fresh MessageBoxContent replaces the empty one created at the start, so no
                    ' field from elsewhere can carry over.
                    content = New MessageBoxContent
                    With content
                        .Message = Resources.AuResources.GetStringValue("General_Message_H")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")

                    Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, content))
                Else
                    ' The key is only probed for existence, so it is closed straight away.
                    registryKey.Close()
                End If

                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")

                ' Ok carries no MessageBoxContent; only the exit results include one.
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))


            Catch ex1 As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                we.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " & we.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw we
            End Try

        End Function

        ''' <summary>
        ''' Checks that a resource given as a file URI points to an existing file; any other scheme
        ''' is accepted as is.
        ''' </summary>
        Friend Shared Function IsHtmlFileExist(ByVal pathResource As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Dim content As New MessageBoxContent


            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")

            Try
                ' New Uri throws for Nothing, an empty string or a relative path. That exception
                ' lands in the generic catch and is rethrown tagged PreInit_IsHtmlFileExist_Error,
                ' not turned into a dialog result.
                Dim pathLink As New System.Uri(pathResource)

                ' Only file URIs are checked; an http address returns Ok without any request being
                ' made.
                If pathLink.Scheme = Uri.UriSchemeFile Then

                    If Not (New System.IO.FileInfo(pathLink.LocalPath)).Exists Then

                        With content
                            .Message = Resources.AuResources.GetStringValue("General_Message_AZ")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        End With

                        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")

                        Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, content))

                    End If
                End If

                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")

                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))

            Catch ex As WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw

            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isHtmlExist du PreInit", ex)
                we.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Unlike the other methods, the error text goes only into the FinTrace message and
                ' is not written through Trace.TraceError.
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & we.ToString)
                Throw we

            End Try

        End Function

    End Class

End Namespace
