' Performs the pre-initialization checks and settings capture for an assigned unit built on Access
' 16.0, each step a shared method of a non-inheritable class. initAU stores the resource manager
' that IsValidApplication and IsHtmlFileExist use to build warning messages, so it has to run
' before them. The checks return a ReadyState: either Ok to continue, or
' ShowDialogAndImmediateExit with a MessageBoxContent describing the problem. Other steps read
' current-user settings into a UserParameters object, make sure an application instance exists,
' and handle the trusted bar value. Each method lets WindowsApplicationException pass unchanged
' and wraps other exceptions with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.V1.Plugin
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows.Forms

Namespace My.Component
    Friend NotInheritable Class PreInit
#Region "Enumerations"
        ''' <summary>
        ''' Error numbers assigned to the wrapping exceptions by the methods below, so a log entry
        ''' identifies which step failed.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreInit_initau_error = 74685754
            PreInit_commontasks_error = 74685755
            PreInit_saveparamuser_error = 74685756
            PreInit_isvalidapplication_error = 74685757
            PreInit_reduceandmaximize_error = 74685758
            PreInit_hassolverplugin_error = 74685759
            PreInit_ishtmlfileexist_error = 74685760
            PreInit_finaltasks_error = 74685761
            PreInit_saveregistryvalues_error = 74685762
        End Enum
#End Region


#Region "Variables privees"

        Private Shared dialogBox As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
        ''' <summary>
        ''' Shared instance that FinalTasks uses to read and write the trusted bar value; being
        ''' Shared, it lives for every call in the process.
        ''' </summary>
        Private Shared commonTools As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common

#End Region

#Region "Méthodes privees"



#Region "SaveRegistryValues"
        ''' <summary>
        ''' Copies the current user's Office 16.0 toolbar ScreenTipScheme setting into
        ''' userParameters.ShowToolTips as a string, opening the key read-only. When the key or the
        ''' value is absent, ShowToolTips keeps whatever it already held. This is the same value
        ''' that Init.FinalTasks writes back as 0.
        ''' </summary>
        Friend Shared Sub SaveRegistryValues(ByRef userParameters As UserParameters)

            Dim RKey As RegistryKey = Nothing

            TraceHelp.DebutTrace("PreInit", "SaveRegistryValues")
            Try
                ' Recup des paramètres d'activation des info bulles
                RKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")
                If RKey IsNot Nothing Then
                    If RKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                        ' The "0" default applies only if the value vanishes between the existence
                        ' check and this read; a stored DWORD 1, for example, becomes the string
                        ' "1".
                        userParameters.ShowToolTips = RKey.GetValue("ScreenTipScheme", "0").ToString
                    End If
                    RKey.Close()
                End If

                Trace.TraceInformation("Retour : OK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Pre-Init.SaveRegistryValues pour la sauvegarde des paramètres registre de l'utilisateur", excepException)
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
                Ex.ErrorNumber = enuExceptionNumber.PreInit_saveregistryvalues_error
                Throw Ex
            End Try
            ' Reached only on success, because both catch blocks rethrow after writing their own
            ' exit trace.
            TraceHelp.FinTrace("PreInit", "SaveRegistryValues")
        End Sub
#End Region


#Region "initAU"
        ''' <summary>
        ''' Publishes resourceManager through the shared Resources.AuResources slot and reports Ok.
        ''' The warning texts in IsValidApplication and IsHtmlFileExist are looked up through that
        ''' slot, so this call needs to come first.
        ''' </summary>
        Friend Shared Function initAU(resourceManager As [V1].AssignedUnit.ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreInit", "initAU")
            Try
                Resources.AuResources = resourceManager

                Trace.TraceInformation("Retour : Ok")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "initAU")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.initAU pour la préinitialisation d'une AU", excepException)
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "initAU")
                Ex.ErrorNumber = enuExceptionNumber.PreInit_initau_error
                Throw Ex
            End Try
        End Function
#End Region

#Region "CommonTasks"


        Friend Shared Sub CommonTasks()

            TraceHelp.DebutTrace("PreInit", "CommonTasks")
            Try


                ' An instance is created for any state other than Ok or NotVisible, so a running
                ' but hidden instance is left as is rather than replaced.
                Dim eTest As ApplicationManager.EnuApplicationSate = ApplicationManager.IsApplicationAlive()

                ' Example: Ok or NotVisible skips creation, and any other state value leads to
                ' CreateNewApplication. And does not short-circuit, so both comparisons are always
                ' evaluated, which has no side effect here.
                If Not eTest = ApplicationManager.EnuApplicationSate.Ok And Not eTest = ApplicationManager.EnuApplicationSate.NotVisible Then
                    ApplicationManager.CreateNewApplication()
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", excepException)
                Ex.ErrorNumber = enuExceptionNumber.PreInit_commontasks_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw Ex
            End Try
            TraceHelp.FinTrace("PreInit", "CommonTasks")
        End Sub
#End Region

#Region "FinalTasks"

        ''' <summary>
        ''' Reads the current trusted bar setting into userparameters.regTrustedBar_Value, then
        ''' writes that same value back through commonTools unless it equals regState.NotVisible, in
        ''' which case nothing is written.
        ''' </summary>
        Friend Shared Sub FinalTasks(userparameters As UserParameters)
            TraceHelp.DebutTrace("PreInit", "FinalTasks")
            Try

                userparameters.regTrustedBar_Value = commonTools.getRegTrustedBarValue()
                If (userparameters.regTrustedBar_Value) <> Tools.Common.regState.NotVisible Then commonTools.setRegTrustedBarValue(userparameters.regTrustedBar_Value)


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode FinalTasks du preinit d'une AU", excepException)
                Ex.ErrorNumber = enuExceptionNumber.PreInit_finaltasks_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw Ex
            End Try
            TraceHelp.FinTrace("PreInit", "FinalTasks")
        End Sub
#End Region
#Region "SaveUserParameters"

        ''' <summary>
        ''' Only traces entry and exit; userParameters goes back to the caller unchanged.
        ''' </summary>
        Friend Shared Sub SaveParamUser(ByRef userParameters As UserParameters)
            TraceHelp.DebutTrace("PreInit", "SaveParamUser")
            Try

                TraceHelp.FinTrace("PreInit", "SaveParamUser", "OK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveParamUser")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur", excepException)
                Ex.ErrorNumber = enuExceptionNumber.PreInit_saveparamuser_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "SaveParamUser")
                Throw Ex
            End Try
        End Sub
#End Region


#Region "IsValidApplication"

        ''' <summary>
        ''' Checks in order that the Access.Application.16 ProgID resolves to a type and that
        ''' HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access exists. The first check that
        ''' fails returns ShowDialogAndImmediateExit with a warning. Its message key tells the two
        ''' cases apart: General_Message_E for the ProgID and General_Message_H for the key.
        ''' </summary>
        Friend Shared Function IsValidApplication() As AssignedUnit.ReadyState
            Dim messageBoxContent As New MessageBoxContent()
            Dim RKey As RegistryKey = Nothing


            TraceHelp.DebutTrace("PreInit", "IsValidApplication")
            Try

                ' On verifie si l'appli est installée sur le poste
                If ComRegistry.ClassRegistry.GetTypeFromProgID("Access.Application.16") Is Nothing Then
                    messageBoxContent.Message = [Resources].AuResources.GetStringValue("General_Message_E")
                    messageBoxContent.Title = [Resources].AuResources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxContent)
                End If


                ' On regarde si la clé 16.0\Access est dans le registre HKEY_CURRENT_USER/Software/Microsoft/Office
                RKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access")
                ' Example: the ProgID resolves but the current-user key is absent, so the
                ' General_Message_H warning is returned and the Ok path is never reached; a key
                ' that is found is closed below.
                If RKey Is Nothing Then

                    messageBoxContent = New MessageBoxContent()
                    messageBoxContent.Message = [Resources].AuResources.GetStringValue("General_Message_H")
                    messageBoxContent.Title = [Resources].AuResources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxContent)

                End If

                RKey.Close()
                TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", excepException)
                Ex.ErrorNumber = enuExceptionNumber.PreInit_isvalidapplication_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw Ex
            End Try
        End Function
#End Region

#Region "IsHtmlExist"
        ''' <summary>
        ''' Returns ShowDialogAndImmediateExit with the General_Message_AZ warning only when
        ''' pathResource is a file URI whose local path has no existing file. Any other scheme, such
        ''' as an http address, returns Ok without a check.
        ''' </summary>
        Friend Shared Function IsHtmlFileExist(pathResource As String) As AssignedUnit.ReadyState

            Dim messageBoxContent As New MessageBoxContent()

            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")
            Try
                ' The Uri constructor needs an absolute URI or a rooted path; a relative string
                ' such as "page.html", or Nothing, throws, and the generic catch wraps it with
                ' PreInit_ishtmlfileexist_error.
                Dim url = New Uri(pathResource)

                If url.Scheme = Uri.UriSchemeFile Then
                    ' Example: C:\aus\page.html parses with the file scheme and LocalPath
                    ' C:\aus\page.html; if no file is there, the warning state is returned.
                    Dim InfoFichier As New FileInfo(url.LocalPath)

                    If Not InfoFichier.Exists Then

                        messageBoxContent.Message = [Resources].AuResources.GetStringValue("General_Message_AZ")
                        messageBoxContent.Title = [Resources].AuResources.GetStringValue("MessageBox_Title_Warning")
                        messageBoxContent.Buttons = MessageBoxButtons.OK
                        messageBoxContent.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, messageBoxContent)
                    End If
                End If
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isHtmlExist du PreInit", excepException)
                Ex.ErrorNumber = enuExceptionNumber.PreInit_ishtmlfileexist_error
                ' Here the wrapped error is recorded only in the exit trace, not through
                ' Trace.TraceError as in the other methods.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & Ex.ToString)
                Throw Ex
            End Try
        End Function
#End Region


#End Region
    End Class

End Namespace
