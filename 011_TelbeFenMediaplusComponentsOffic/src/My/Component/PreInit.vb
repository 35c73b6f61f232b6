' Runs pre-start checks and setup for an assigned unit that drives an external desktop
' application. Each check returns a ReadyState that is either Ok or a non-Ok state carrying a
' ready-made warning MessageBoxContent. The checks cover four things: whether a window of a given
' class is already open, whether a COM ProgID and a per-user registry key are present, whether a
' running instance is busy, and whether a local template file exists. CommonTasks empties working
' folders and makes sure an application instance is running, and SaveParamApplication copies
' per-user registry settings into a UserParameters object. Every method is Shared and uses the
' same trace-and-wrap error pattern, and the only shared state is the launch flag exposed through
' AU101.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Namespace My.Component
Friend NotInheritable Class PreInit

    ''' <summary>
    ''' The private constructor blocks instances, so callers use the Shared methods directly as
    ''' PreInit.X.
    ''' </summary>
    Private Sub New()
    End Sub

    'Mode de lancement de l'application par l'AU 101
    Public Class AU101
        ''' <summary>
        ''' Instance property backed by the Shared field _isShellExec, so every AU101 object reads
        ''' and writes the same value, and a change made through one instance shows through all the
        ''' others for the life of the process.
        ''' </summary>
        Public Property isShellExec As Boolean
            Get
                Return PreInit._isShellExec
            End Get
            Set(ByVal Value As Boolean)
                PreInit._isShellExec = Value
            End Set
        End Property
    End Class

#Region "Constante(s)"

    ''' <summary>
    ''' Numbers put into WindowsApplicationException.ErrorNumber when a method wraps an unexpected
    ''' exception, with one value per method so a logged number identifies which check failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        PreInit_CommonTasks_Error = 22493273
        PreInit_FinalTasks_Error = 22493336
        PreInit_SaveParamApplication_Error = 22493274
        PreInit_IsDialogBoxClosed_Error = 22493275
        PreInit_isApplicationInstalled_Error = 22493276
        PreInit_IsHtmlFileExist_Error = 22493277
        PreInit_IsApplicationStarted_Error = 32492605
    End Enum

#End Region

#Region "Variable(s)"

    ''' <summary>
    ''' Storage behind AU101.isShellExec; it stays False until CommonTasks receives an AU101 and has
    ''' to create an application instance.
    ''' </summary>
    Private Shared _isShellExec As Boolean

#End Region

#Region "Groupe de fonctions"

#Region "Fonctions privées"

#End Region

#Region "Fonctions internes"

    ''' <summary>
    ''' Vérification si application démarré
    ''' </summary>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function IsApplicationStarted(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager _
                                                ) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As New MessageBoxContent
        Dim oDialogBox As New DialogBox

        Tracehelp.DebutTrace("PreInit", "IsApplicationStarted")
        Try
            ' A non-zero handle from findHwndWindow for this window class means an instance is
            ' already open, so the caller gets ShowDialogAndStartAgain with the F1 warning instead
            ' of Ok.
            If oDialogBox.findHwndWindow("", "PPTFrameClass") <> IntPtr.Zero Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_F1")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace("PreInit", "IsApplicationStarted", "ShowDialogAndStartAgain")
                Return New ReadyState(EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Tracehelp.FinTrace("PreInit", "IsApplicationStarted", "Ok")
            Return New ReadyState(EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "IsApplicationStarted")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_IsApplicationStarted_Error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace("PreInit", "IsApplicationStarted")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' taches communes
    ''' </summary>
    ''' <param name="processName">Nom de processus</param>
    ''' <param name="resources">Gestionnaire de ressources</param>
    ''' <param name="paths">Gestionnaire de chemin</param>
    ''' <param name="App101Manager">Gestionnaire du process App</param>
    Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Paths, Optional ByRef App101Manager As AU101 = Nothing)

        Dim oCommon As New Tools.Common

        Tracehelp.DebutTrace("PreInit", "CommonTasks")
        Try
            ' Both working folders are emptied first, the one returned by the paths indexer for
            ' these resources and then the template folder. This happens even when an instance
            ' turns out to be alive and the method leaves early, so leftovers from an earlier run
            ' are removed either way.
            ApplicationManager.deleteAllFilesAndFolders(paths(resources))
            ApplicationManager.deleteAllFilesAndFolders(paths.TemplateFolder(resources))

            ' Shared assignment: it sets the resource manager for every later use of DialogBox,
            ' not only for this call.
            DialogBox.getResources = resources
            Dim iresult As ApplicationManager.EnuApplicationSate
            iresult = ApplicationManager.IsApplicationAlive()
            ' When ApplicationManager reports an instance alive, it is reused: nothing is created,
            ' and App101Manager.isShellExec keeps whatever value it already had.
            If iresult = ApplicationManager.EnuApplicationSate.Ok Then Exit Sub
            ' When an AU101 is passed, launching through the process is tried first and its
            ' Boolean result is stored in the shared flag; CreateNewApplication runs only if that
            ' result is False. When no AU101 is passed, CreateNewApplication is called directly
            ' and the flag is left untouched.
            If Not App101Manager Is Nothing Then
                App101Manager.isShellExec = ApplicationManager.CreateNewApplicationByProcess(processName)
                If Not App101Manager.isShellExec Then ApplicationManager.CreateNewApplication(processName)
            Else
                ApplicationManager.CreateNewApplication(processName)
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "CommonTasks")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_CommonTasks_Error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace("PreInit", "CommonTasks")
            Throw newEx
        End Try

    End Sub

    ''' <summary>
    ''' taches finales
    ''' </summary>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function FinalTasks(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager _
                                      ) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The Try body only writes the trace and returns Ok, so the result is always Ok unless the
        ' trace calls themselves throw.
        Tracehelp.DebutTrace("PreInit", "FinalTasks")
        Try

            Tracehelp.FinTrace("PreInit", "FinalTasks", "Ok")
            Return New ReadyState(EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "FinalTasks")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_FinalTasks_Error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace("PreInit", "FinalTasks")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' Sauvegarde des paramètres utilisateur liés à l'application
    ''' </summary>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function SaveParamApplication( _
        ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As UserParameters

        ' Per-user subkey holding the folders last used by the application. OpenSubKey opens it
        ' read-only, and if it is missing it is created, so the reads below run on a real key
        ' instead of failing on Nothing.
        Dim sSubKey As String = "SOFTWARE\Microsoft\Office\15.0\Powerpoint\RecentFolderList"
        Dim regKey As RegistryKey = Nothing

        Tracehelp.DebutTrace("PreInit", "SaveParamApplication")
        Try
            Dim oUserParameters As New UserParameters

            regKey = Registry.CurrentUser.OpenSubKey(sSubKey)
            If IsNothing(regKey) Then regKey = Registry.CurrentUser.CreateSubKey(sSubKey)

            ' Each of the five values is copied only when it is present, so a missing value leaves
            ' the matching UserParameters property at its default. These are named values such as
            ' "Default", not the key's unnamed default value.
            If Not IsNothing(regKey.GetValue("Default")) Then oUserParameters.OldDefaultPath = regKey.GetValue("Default").ToString()
            If Not IsNothing(regKey.GetValue("SoundDir")) Then oUserParameters.OldSoundPath = regKey.GetValue("SoundDir").ToString()
            If Not IsNothing(regKey.GetValue("MultimediaDir")) Then oUserParameters.OldMultimediaPath = regKey.GetValue("MultimediaDir").ToString()
            If Not IsNothing(regKey.GetValue("PictureDir")) Then oUserParameters.OldPicturePath = regKey.GetValue("PictureDir").ToString()
            If Not IsNothing(regKey.GetValue("TemplateDir")) Then oUserParameters.OldTemplatePath = regKey.GetValue("TemplateDir").ToString()
            If Not IsNothing(regKey) Then regKey.Close()

            ' Second, independent key. When the key is absent, DisplayToolTips is left unset; when
            ' the key exists but has no ScreenTipScheme value, the string "0" is stored instead.
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
            If regKey IsNot Nothing Then
                oUserParameters.DisplayToolTips = regKey.GetValue("ScreenTipScheme", "0").ToString()
                regKey.Close()
            End If

            Trace.TraceInformation("Retour : OK")
            Tracehelp.FinTrace("PreInit", "SaveParamApplication", "userParameters")
            Return oUserParameters
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "SaveParamApplication")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_SaveParamApplication_Error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace("PreInit", "SaveParamApplication")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' Vérification si l'application est occupée par une boîte de dialogue
    ''' </summary>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function IsDialogBoxClosed( _
        ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager _
        ) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As New MessageBoxContent

        Tracehelp.DebutTrace("PreInit", "IsDialogBoxClosed")
        Try
            DialogBox.getResources = resources
            ' Looks up a running process by the name held in the ApplicationProcessName resource.
            ' The result is not returned; it is read back through ApplicationManager.getProcess.
            ApplicationManager.GetExistingProcess(resources.GetStringValue("ApplicationProcessName"))
            If Not ApplicationManager.getProcess Is Nothing Then
                If ApplicationManager.IsApplicationBusy() Then
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_I")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Tracehelp.FinTrace("PreInit", "IsDialogBoxClosed", "ShowDialogAndExit")
                    Return New ReadyState(EnuReadyState.ShowDialogAndExit, oMessageBoxContent)
                End If
            End If

            Tracehelp.FinTrace("PreInit", "IsDialogBoxClosed", "Ok")
            Return New ReadyState(EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "IsDialogBoxClosed")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_IsDialogBoxClosed_Error)
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace("PreInit", "IsDialogBoxClosed")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    '''Vérifie si PowerPoint est présent
    ''' </summary>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function isApplicationInstalled( _
        ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager _
    ) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As MessageBoxContent = Nothing
        Dim regKey As RegistryKey = Nothing

        Tracehelp.DebutTrace("PreInit", "isApplicationInstalled")
        ' Two checks run in order, and the first failure returns at once. First the COM ProgID
        ' must resolve to a type, then the per-user registry key must exist. Each failure yields
        ' ShowDialogAndImmediateExit with its own message (H for the ProgID, J for the key), so
        ' the message shown tells which check failed.
        Try
            'Existence du produit
            If IsNothing(ComRegistry.ClassRegistry.GetTypeFromProgID("PowerPoint.Application.15")) Then
                oMessageBoxContent = New MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_H")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
                Return New ReadyState(EnuReadyState.ShowDialogAndImmediateExit, oMessageBoxContent)
            End If
            'Existence d'une clé du produit
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\PowerPoint")
            If IsNothing(regKey) Then
                oMessageBoxContent = New MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_J")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
                Return New ReadyState(EnuReadyState.ShowDialogAndImmediateExit, oMessageBoxContent)
            Else
                ' The key is opened only to test that it exists, so it is closed straight away and
                ' none of its values are read.
                regKey.Close()
            End If

            Tracehelp.FinTrace("PreInit", "isApplicationInstalled", "Ok")
            Return New ReadyState(EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "isApplicationInstalled")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " & newEx.ToString)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_isApplicationInstalled_Error)
            Tracehelp.FinTrace("PreInit", "isApplicationInstalled")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    '''Vérifie si le fichier html modèle est présent
    ''' </summary>
    ''' <param name="sPathResource">Chemin d'accès sur l'application</param>
    ''' <param name="resources">Gestionnaire de ressources</param>
    Friend Shared Function IsHtmlFileExist( _
    ByVal sPathResource As String, _
    ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager _
    ) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As New MessageBoxContent

        Tracehelp.DebutTrace("PreInit", "IsHtmlFileExist")
        Try
            ' New Uri accepts an absolute local path as well as a URI. For example, "C:\x\t.html"
            ' gets scheme file and LocalPath "C:\x\t.html". A relative path such as "t.html"
            ' throws UriFormatException, which ends up wrapped with the IsHtmlFileExist error
            ' number.
            Dim o As New Uri(sPathResource)
            If o.Scheme = Uri.UriSchemeFile AndAlso Not (New IO.FileInfo(o.LocalPath).Exists) Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_AZ")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                Return New ReadyState(EnuReadyState.ShowDialogAndImmediateExit, oMessageBoxContent)
            End If

            Tracehelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
            Return New ReadyState(EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace("PreInit", "IsHtmlFileExist")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
            newEx.ErrorNumber = CInt(PreInit.enuExceptionNumber.PreInit_IsHtmlFileExist_Error)
            ' Unlike the other methods, this one passes the wrapped error text to the closing
            ' trace call instead of writing it through Trace.TraceError.
            Tracehelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & newEx.ToString)
            Throw newEx
        End Try
    End Function

#End Region

#End Region

End Class
End Namespace
