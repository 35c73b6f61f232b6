Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports System.Security.Permissions
Imports System.Xml.Serialization

Namespace My.Component

    ''' <summary>
    ''' Static holder for the pre-initialisation checks run before an exercise. The private
    ''' constructor below keeps it from being created, so every member is called through the type.
    ''' </summary>
    Friend NotInheritable Class PreInit
        ''' <summary>
        ''' Shared by the whole process, so every AU101 instance reads and writes this same flag.
        ''' </summary>
        Private Shared _isShellExec As Boolean

        Private Sub New()
        End Sub

        Public Class AU101
            ''' <summary>
            ''' The value lives in PreInit._isShellExec, not in the instance. Two AU101 objects
            ''' therefore always report the same value, and the last Set wins.
            ''' </summary>
            Public Property isShellExec() As Boolean
                Get
                    Return _isShellExec
                End Get
                Set(ByVal value As Boolean)
                    PreInit._isShellExec = value
                End Set
            End Property
        End Class

#Region "Enumération des numéros des exceptions de la pré-initialisation"
        ''' <summary>
        ''' Each catch block sets one of these numbers on the WindowsApplicationException it builds.
        ''' A WindowsApplicationException that is already on its way up is rethrown as is, and its
        ''' number is left unchanged.
        ''' </summary>
        Friend Enum enuExceptionNumber
            ''' <Summary>
            ''' Erreur dans les tâches communes aux AU de pré-initialisation 
            ''' </Summary>
            PreInit_commontasks_error = 74532301
            ''' <Summary>
            ''' Erreur dans les tâches finales de la pré-initialisation
            ''' </Summary>
            PreInit_finaltasks_error = 74532302
            ''' <Summary>
            ''' Erreur durant la sauvegarde des paramètres utilisateur liés à l'application
            ''' </Summary>
            PreInit_saveparamapplication_error = 74532303
            ''' <Summary>
            ''' Erreur durant la vérification si la boite de dialogue est ouvert ou non
            ''' </Summary>
            PreInit_isdialogboxclosed_error = 74532304
            ''' <Summary>
            ''' Erreur durant la vérification si l'application existe
            ''' </Summary>
            PreInit_isapplicationinstalled_error = 74532305
            ''' <Summary>
            ''' Erreur durant la vérification si l'aide existe
            ''' </Summary>
            PreInit_ishtmlfileexist_error = 74532306
            ''' <Summary>
            ''' Erreur durant l'utilisation de la fonction : Vérifie si PowerPoint est ouvert sur l'ordinateur
            ''' </Summary>
            PreInit_isapplicationstarted_error = 74532307
        End Enum
#End Region

#Region "Fonctions spécifiques aux AU"

        ''' <Summary>
        ''' Vérification si l'application est déjà présent sur le pc
        ''' </Summary>
        ''' <param name="resources">Item de langue avec les erreurs</param>
        ''' <remarks></remarks>
        Friend Shared Function IsApplicationStarted(ByVal resources As V1.ResourceManager) As ReadyState

            Dim message As New MessageBoxContent
            Dim dialog As New DialogBox
            Tracehelp.DebutTrace(NameOf(My.Component.PreInit), NameOf(IsApplicationStarted))

            Try
                ' On vérifie si les applications sont déjà ouvertes.
                Dim listProcess As New List(Of Diagnostics.Process)
                ' Each GetProcessesByName call returns new Process objects. The list refreshed
                ' here is separate from the arrays read on the next lines.
                listProcess.AddRange(Diagnostics.Process.GetProcessesByName("POWERPNT"))
                listProcess.ForEach(AddressOf updateProcess)
                ' Any running POWERPNT process counts, whatever user or session it belongs to.
                If Diagnostics.Process.GetProcessesByName("POWERPNT").Length > 0 Then
                    'Si c'est le cas, on active la première instance trouvée
                    Try
                        ' AppActivate throws when the process has no visible main window, for
                        ' example one still loading or shown only in the taskbar. That error is
                        ' ignored on purpose, so the warning below is still returned.
                        AppActivate(Diagnostics.Process.GetProcessesByName("POWERPNT")(0).Id)
                    Catch ex As Exception
                        'Pour le cas ou The process must have a main window handle that is visible.
                        '(image dans la barre de tache)
                    End Try
                    message = New MessageBoxContent
                    message.Message = resources.GetStringValue("General_Message_F1")
                    message.Title = resources.GetStringValue("MessageBox_Title_Warning") ' Mise au propre du message
                    message.Buttons = MessageBoxButtons.OK
                    message.Icon = MessageBoxIcon.Exclamation
                    Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsApplicationStarted), "ShowDialogAndStartAgain")
                    ' The caller gets the message to show and is asked to shut the program down
                    ' and start again. Nothing is closed here.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                Else
                    Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsApplicationStarted), "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                ' Errors already wrapped lower down go up unchanged. Any other error is wrapped
                ' once with PreInit_isapplicationstarted_error.
                Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsApplicationStarted))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue dans la fonction IsApplicationStarted du PreInit", ex)
                exApp.ErrorNumber = enuExceptionNumber.PreInit_isapplicationstarted_error
                Trace.TraceError("Error : " & exApp.ToString)
                Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsApplicationStarted))
                Throw exApp
            End Try
        End Function

        ''' <summary>
        ''' Used by List.ForEach, which needs a Sub taking one Process.
        ''' </summary>
        Private Shared Sub updateProcess(ByVal process As Diagnostics.Process)
            process.Refresh()
        End Sub
        ''' <Summary>
        ''' Voir documentation AU002
        ''' </Summary>
        ''' <remarks></remarks>
        Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As V1.AssignedUnit.ResourceManager, ByVal paths As Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths,
                                       Optional ByRef App101Manager As AU101 = Nothing)

            Dim common As New Tools.Common
            Tracehelp.DebutTrace(NameOf(PreInit), NameOf(CommonTasks))

            ' The work folder and the template folder are emptied before the program is started.
            ' Files left from an earlier exercise are therefore gone when it opens.
            Try
                'Supprime tout les fichiers présents dans le répertoire
                ApplicationManager.deleteAllFilesAndFolders(paths(resources))
                'Supprime tout les fichiers présents dans le templates
                ApplicationManager.deleteAllFilesAndFolders(paths.TemplateFolder(resources))
                ' POUR LES DIALOGS BOX 
                DialogBox.getResources = resources

                ' Pour le Powerpoint, 
                ' Si le processus n'est pas encore crée, il y a le temps de chargement du Powerpoint
                ' Donc le programme continue sans lancer ni l'application par le POINT.LNK
                ' ni par la ligne de commande
                '(le programme ne vas pas attendre car cela peut prendre du temps suivant les PCs)
                ' EN CONSEQUENCE, DANS CE CAS, ON VA LANCER L'APPLICATION PAR LES 2 MOYENS  
                ' ET SE SERVIR POUR EXECUTER LA TACHE DES INCREMENTS AU 101.

                ' Référencement de l'application
                If (ApplicationManager.IsApplicationAlive() <> ApplicationManager.EnuApplicationSate.Ok) Then
                    ' The program is started only when IsApplicationAlive is not Ok. Without an
                    ' AU101 it goes straight to CreateNewApplication.
                    If App101Manager IsNot Nothing Then
                        ' On vérifie si l'application est déjà dans la mémoire( application Pré lancée)
                        App101Manager.isShellExec = ApplicationManager.CreateNewApplicationByProcess(processName)

                        ' The result of the process-based start goes into the shared flag. When it
                        ' is False, the program is started a second way, so one of the two methods
                        ' has launched it.
                        If Not App101Manager.isShellExec Then
                            ApplicationManager.CreateNewApplication(processName)
                        End If
                    Else
                        ApplicationManager.CreateNewApplication(processName)
                    End If
                End If
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(CommonTasks))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                exApp.ErrorNumber = PreInit.enuExceptionNumber.PreInit_commontasks_error
                Trace.TraceError("Error : " & exApp.ToString)
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(CommonTasks))
                Throw exApp
            End Try
        End Sub
        ''' <Summary>
        ''' Voir documentation AU002
        ''' </Summary>
        ''' <remarks></remarks>
        Friend Shared Function FinalTasks(ByVal resources As V1.ResourceManager) As ReadyState
            ' Always returns Ok, and resources is not read. The catch blocks only come into play
            ' if the tracing calls throw.
            Tracehelp.DebutTrace(NameOf(PreInit), NameOf(FinalTasks))
            Try
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks), "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                exApp.ErrorNumber = PreInit.enuExceptionNumber.PreInit_finaltasks_error
                Trace.TraceError("Error : " & exApp.ToString)
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(FinalTasks))
                Throw exApp
            End Try
        End Function

        ''' <Summary>
        ''' Sauvegarde des paramètres utilisateurs liés à l'application
        ''' </Summary>
        Friend Shared Function SaveParamApplication(ByVal resources As V1.ResourceManager) As UserParameters
            ' Read under HKEY_CURRENT_USER, so the folders saved are those of the current Windows
            ' user only.
            Dim registredKey As String = "SOFTWARE\Microsoft\Office\16.0\Powerpoint\RecentFolderList"
            Dim regKey As RegistryKey = Nothing
            Tracehelp.DebutTrace(NameOf(PreInit), NameOf(SaveParamApplication))

            Try
                Dim paths As New UserParameters

                'Lecture de la base de REG pour récupérer les indications de chemins
                regKey = Registry.CurrentUser.OpenSubKey(registredKey) ' Le sous clé est dans HKEY_CURRENT_USER
                ' A missing RecentFolderList key is created here, not just skipped. Calling this
                ' method can therefore write to the registry.
                If regKey Is Nothing Then
                    regKey = Registry.CurrentUser.CreateSubKey(registredKey)
                End If
                ' Each folder value is optional. A missing value leaves the matching
                ' UserParameters field as UserParameters sets it.
                If regKey.GetValue("Default") IsNot Nothing Then
                    paths.OldDefaultPath = regKey.GetValue("Default").ToString
                End If
                If regKey.GetValue("SoundDir") IsNot Nothing Then
                    paths.OldSoundPath = regKey.GetValue("SoundDir").ToString
                End If
                If regKey.GetValue("MultimediaDir") IsNot Nothing Then
                    paths.OldMultimediaPath = regKey.GetValue("MultimediaDir").ToString
                End If
                If regKey.GetValue("PictureDir") IsNot Nothing Then
                    paths.OldPicturePath = regKey.GetValue("PictureDir").ToString
                End If
                If regKey.GetValue("TemplateDir") IsNot Nothing Then
                    paths.OldTemplatePath = regKey.GetValue("TemplateDir").ToString
                End If

                If regKey IsNot Nothing Then
                    regKey.Close()
                End If
                ' Gestion des toolbars : les infos 'info-bulle' et 'sur le bouton' sont stockés de la même façon 0 = activé, 1 = Désactivé
                ' Le conteneur dans les préférences utilisateurs est affecté à -1, 0 et 1 
                ' Valeur Prefus.Visible dans le 101
                ' -1 : Visible, 0 : Invisible, 1 : Modifiable par l'utlisateur
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")
                ' Unlike the folder key, this key is not created. If it is missing,
                ' DisplayToolTips keeps its default.
                If regKey IsNot Nothing Then
                    ' A missing ScreenTipScheme value is read as "0". The value is kept as a
                    ' string, not converted to a number.
                    paths.DisplayToolTips = regKey.GetValue("ScreenTipScheme", "0").ToString
                    regKey.Close()
                End If
                ' Valeurs : 
                ' 1 Afficher les info-bulle
                ' 0 Ne pas afficher les info-bulle
                Trace.TraceInformation("Retour : OK")
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(SaveParamApplication), "userParameters")
                Return paths
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(SaveParamApplication))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
                exApp.ErrorNumber = enuExceptionNumber.PreInit_saveparamapplication_error
                Trace.TraceError("Error : " & exApp.ToString)
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(SaveParamApplication))
                Throw exApp
            End Try
        End Function

        ''' <Summary>
        ''' Vérifie si la dialogBox est fermée ou non
        ''' </Summary>
        ''' <param name="resources">Item de langue avec les erreurs</param>
        ''' <remarks></remarks>
        Friend Shared Function IsDialogBoxClosed(ByVal resources As V1.ResourceManager) As ReadyState

            Dim message As New MessageBoxContent
            Tracehelp.DebutTrace(NameOf(My.Component.PreInit), NameOf(IsDialogBoxClosed))

            Try
                ' REM : On stock dans une variable "static" l'instance GUID de Powerpoint,
                ' afin de connaitre l'instance a fermer par la suite et avec cela, connaitre les instances de la boite
                ' de dialogue crée après l'initialisation de powerpoint
                DialogBox.getResources = resources
                ' The process name comes from the language resources. The call fills
                ' ApplicationManager.getProcess, which the next line reads.
                ApplicationManager.GetExistingProcess(CType(resources, V1.AssignedUnit.ResourceManager).ApplicationProcessName)
                ' With no running process, no dialog can be open, and the check returns Ok.
                If ApplicationManager.getProcess IsNot Nothing Then
                    'Veérifier si celle-ci n'est pas ouverte
                    If ApplicationManager.IsApplicationBusy() Then
                        message.Message = resources.GetStringValue("General_Message_I")
                        message.Title = resources.GetStringValue("MessageBox_Title_Warning") ' Mise au propre du message
                        message.Buttons = MessageBoxButtons.OK
                        message.Icon = MessageBoxIcon.Exclamation
                        Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsDialogBoxClosed), "ShowDialogAndExit")
                        ' An open dialog gives ShutDown, not ImmediateExit. The caller shows the
                        ' message and closes down.
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, message)
                    End If
                End If

                Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsDialogBoxClosed), "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsDialogBoxClosed))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                exApp.ErrorNumber = enuExceptionNumber.PreInit_isdialogboxclosed_error
                Trace.TraceError("Error : " & exApp.ToString)
                Tracehelp.FinTrace(NameOf(My.Component.PreInit), NameOf(IsDialogBoxClosed))
                Throw exApp
            End Try
        End Function

        ''' <Summary>
        ''' Vérification si l'application est déjà présent sur le pc
        ''' </Summary>
        ''' <param name="resources">Item de langue avec les erreurs</param>
        ''' <remarks></remarks>
        Friend Shared Function isApplicationInstalled(ByVal resources As V1.ResourceManager) As ReadyState

            Dim message As MessageBoxContent = Nothing
            Dim regKey As RegistryKey = Nothing
            Tracehelp.DebutTrace(NameOf(PreInit), NameOf(isApplicationInstalled))

            ' Two checks must both pass. First the PowerPoint.Application.16 ProgID must be
            ' registered on the machine, then a per-user PowerPoint 16.0 key must exist. Either
            ' failure ends with ImmediateExit.
            Try
                'On vérifie si le powerpoint est présent sur le système
                If (ComRegistry.ClassRegistry.GetTypeFromProgID("PowerPoint.Application.16")) Is Nothing Then
                    ' L'application est absente
                    message = New MessageBoxContent
                    message.Message = resources.GetStringValue("General_Message_H")
                    message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    message.Buttons = MessageBoxButtons.OK
                    message.Icon = MessageBoxIcon.Exclamation
                    Tracehelp.FinTrace(NameOf(PreInit), NameOf(isApplicationInstalled), "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, message)
                Else
                    ' Opened read-only, only to test that it exists. It is closed on the success
                    ' path.
                    regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\PowerPoint")
                    ' The ProgID can be registered while this user has never had a PowerPoint
                    ' profile created, so the second check is still needed.
                    If regKey Is Nothing Then ' Même si PowerPoint est installé, il faut vérifier si l'utilisateur a un IHM paramétrable
                        'L'utilisateur n'a pas l'objet PowerPoint
                        'On arrete tout courant
                        message = New MessageBoxContent
                        message.Message = resources.GetStringValue("General_Message_J")
                        message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        message.Buttons = MessageBoxButtons.OK
                        message.Icon = MessageBoxIcon.Exclamation
                        Tracehelp.FinTrace(NameOf(PreInit), NameOf(isApplicationInstalled), "ShowDialogAndImmediateExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, message)
                    Else
                        regKey.Close()
                        Tracehelp.FinTrace(NameOf(PreInit), NameOf(isApplicationInstalled), "Ok")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(isApplicationInstalled))
                Throw
            Catch ex As Exception
                Dim Exapp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " & Exapp.ToString)
                Exapp.ErrorNumber = enuExceptionNumber.PreInit_isapplicationinstalled_error
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(isApplicationInstalled))
                Throw Exapp
            End Try
        End Function

        ''' <Summary>
        ''' Vérification si l'aide existe
        ''' </Summary>
        ''' <remarks></remarks>
        Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As V1.ResourceManager) As ReadyState

            Dim message As New MessageBoxContent
            Tracehelp.DebutTrace(NameOf(PreInit), NameOf(IsHtmlFileExist))

            Try
                ' The Uri constructor throws on a relative path or an empty string. That error is
                ' wrapped below with PreInit_ishtmlfileexist_error.
                Dim resourceUri As New Uri(sPathResource)
                ' Only file: URIs are checked. An http or https help address is never tested and
                ' returns Ok.
                If resourceUri.Scheme = Uri.UriSchemeFile Then
                    If Not New System.IO.FileInfo(resourceUri.LocalPath).Exists Then
                        message.Message = resources.GetStringValue("General_Message_AZ")
                        message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        message.Buttons = MessageBoxButtons.OK
                        message.Icon = MessageBoxIcon.Exclamation
                        Tracehelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "ShowDialogAndImmediateExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, message)
                    End If
                End If

                Tracehelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist))
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                exApp.ErrorNumber = enuExceptionNumber.PreInit_ishtmlfileexist_error
                Tracehelp.FinTrace(NameOf(PreInit), NameOf(IsHtmlFileExist), "Error : " & exApp.ToString)
                Throw exApp
            End Try
        End Function
#End Region

    End Class
End Namespace
