' Runs the shared steps that end an exercise: restoring Office user settings, closing the working
' Access database, checking the state of the Access application, and removing user files from an
' exercise folder before the application is disposed. The functions return a ReadyState, which is
' Ok to continue, None, or ShowDialogAndWaitForManualAction with a filled MessageBoxContent when
' the user must act first. Each Friend method wraps its work in TraceHelp.DebutTrace/FinTrace
' calls. Each one rethrows WindowsApplicationException unchanged and wraps any other exception
' with a number from enuExceptionNumber. Access is reached through the shared
' ApplicationManager.Application, so callers must run finalTasks, which disposes it, after the
' steps that query Access.
Imports Microsoft.Win32
Imports TelbeFen.Common.Exceptions
Imports System.Threading
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Namespace My.Component


    ''' <summary>
    ''' Holds only Shared members plus a public constructor, so callers use the methods directly on
    ''' the class without keeping any instance state.
    ''' </summary>
    Friend NotInheritable Class TestComplete


        ''' <summary>
        ''' Ne pas modifier le code suivant
        ''' </summary>
        ''' <remarks></remarks>
        Private Enum enuExceptionNumber
            ''' <summary>
            ''' The general catch of the matching method puts each value into
            ''' WindowsApplicationException.ErrorNumber, so a caller can tell which step failed. The
            ''' values are fixed identifiers and are not in sequence.
            ''' </summary>
            TestComplete_RestoreParamUser_Error = 44506925
            TestComplete_CloseWorkingFile_Error = 44506926
            TestComplete_CommonTasks_Error = 44506927
            TestComplete_FinalTasks_Error = 44506928
            TestComplete_CloseAllFilesInJalralorFolder_Error = 44506924
            TestComplete_RestoreParamDatabase_Error = 44506938
            TestComplete_CloseOtherFiles_Error = 54507037
            TestComplete_CloseAllFilesInJalralorFolders_Error = 44506939
        End Enum

        ''' <summary>
        ''' No instance is needed for any member, because every method is Shared.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Procedure de restauration des paramétres "base" 
        ''' </summary>
        ''' <param name="userParameters"></param>
        ''' <remarks></remarks>
        Friend Shared Sub RestoreParamDatabase(ByVal userParameters As Tools.UserParameters)

            Dim regParam As RegistryKey = Nothing

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "RestoreParamDatabase")

            ' The Try body is empty, so on success the method only writes its opening and closing
            ' trace entries.
            Try
                ' rien à restaurer pour l'instant

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamDatabase")

                ' Rethrow
                Throw
            Catch ex As Exception
                ' A general catch in every Friend method follows the same order: wrap the
                ' exception, set ErrorNumber, log with Trace.TraceError, close the trace, then
                ' throw. Each exit path calls FinTrace, so every DebutTrace has a matching end
                ' entry. The FinTrace after End Try runs only when no exception escaped.
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode RestoreParamDatabase du TestComplete", ex)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamDatabase_Error
                Trace.TraceError("Error : " & Excep.ToString)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamDatabase")

                ' Levé d'une exception
                Throw Excep
            End Try

            ' Trace
            Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamDatabase")

        End Sub

        ''' <summary>
        ''' Procedure de restauration des paramétres "user" 
        ''' </summary>
        ''' <param name="userParameters"></param>
        ''' <remarks></remarks>
        Friend Shared Sub RestoreParamUser(ByVal userParameters As Tools.UserParameters)
            ' Valeurs temporaires pour la gestion du Trust Center (AIDE UTILISATEUR)
            Dim ComObject As New Tools.Common
            Dim regParam As RegistryKey = Nothing

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

            ' If userParameters is Nothing, nothing is restored and no error is raised. Otherwise
            ' the trust center value is restored even when ShowToolTips is Nothing.
            Try
                If Not userParameters Is Nothing Then
                    ' Restauration des infos bulles
                    If Not userParameters.ShowToolTips Is Nothing Then
                        ' The Office 15.0 Toolbars key is opened with write access. If the key
                        ' does not exist, OpenSubKey returns Nothing and the tooltip step is
                        ' skipped quietly.
                        regParam = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                        If Not regParam Is Nothing Then
                            ' ScreenTipScheme is overwritten only when the value already exists,
                            ' so this code never creates it. ShowToolTips is written as a DWord,
                            ' so it must convert to a 32-bit integer, or SetValue throws and the
                            ' error is wrapped with RestoreParamUser_Error.
                            If Not regParam.GetValue("ScreenTipScheme") Is Nothing Then
                                regParam.SetValue("ScreenTipScheme", userParameters.ShowToolTips, RegistryValueKind.DWord)
                            End If
                            regParam.Close()
                        End If
                    End If

                    ' restauration des parametres trustcenter
                    ComObject.restoreTrustCenterRegKey(userParameters.regTrustedBar_Value)
                End If

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode RestoreParamUser du TestComplete", ex)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamUser_Error
                Trace.TraceError("Error : " & Excep.ToString)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")

                ' Levé d'une exception
                Throw Excep
            End Try

            ' Trace
            Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")

        End Sub

        ''' <summary>
        ''' Ferme le fichier de travail associé à l'exercice.
        ''' </summary>
        ''' <param name="workingFile"></param>
        ''' <remarks></remarks>
        Friend Shared Sub CloseWorkingFile(ByVal workingFile As String, ByVal paths As Global.TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")

            ' The database is closed only when all three conditions hold: Access has a current
            ' database, the first workspace holds at least one database, and the current database
            ' name matches workingFile after formatLocalSkyDrivePath and encodePath, ignoring
            ' case. workingFile must therefore already be in that encoded form. If a different
            ' database is open, it is left untouched.
            Try

                ' si le fichier de travail est ouvert,
                If ApplicationManager.Application.CurrentDb IsNot Nothing AndAlso ApplicationManager.Application.DBEngine.Workspaces.Item(0).Databases.Count <> 0 _
                    AndAlso paths.encodePath(paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb.Name, "")).ToLower = workingFile.ToLower Then
                    ' tant qu'un objet est ouvert
                    While isCurrentObjectOpened()
                        ' Objects of type data access page are not closed by this step. Every
                        ' other active object is closed while UserControl is False, and
                        ' UserControl is set back to True afterwards. The same False/True pattern
                        ' surrounds CloseCurrentDatabase below.
                        If ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acDataAccessPage Then
                            ' Passage en mode CLIENT
                            ApplicationManager.Application.UserControl = False
                            ' With acDefault and no object name, DoCmd.Close acts on the active
                            ' object. acSaveNo discards any unsaved changes. The loop then calls
                            ' isCurrentObjectOpened again for the next active object.
                            ApplicationManager.Application.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acDefault, , Microsoft.Office.Interop.Access.AcCloseSave.acSaveNo)
                            ' Passage en mode SERVEUR
                            ApplicationManager.Application.UserControl = True
                        End If
                    End While
                    ' passage en mode CLIENT
                    ApplicationManager.Application.UserControl = False
                    ' fermeture de base
                    ApplicationManager.Application.CloseCurrentDatabase()
                    ' retour en mode serveur
                    ApplicationManager.Application.UserControl = True
                End If

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                Trace.TraceError("Error : " & Excep.ToString)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")

                ' Levé d'une exception
                Throw Excep
            Finally
                ' Rien à purger
            End Try

            ' Trace
            Tools.TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")

        End Sub

        ''' <summary>
        ''' This function closes nothing itself. It only reports whether Access still has a database
        ''' open. If one is open, it returns a warning dialog that asks the user to close files
        ''' manually; if not, it returns Ok. The caller is responsible for showing the dialog and
        ''' for calling again later.
        ''' </summary>
        Friend Shared Function CloseOtherFiles() As ReadyState

            Dim content As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")

            Try

                ' AndAlso stops at the first false test, so CurrentDb and the workspace are never
                ' queried when getProcess returns Nothing.
                If ApplicationManager.getProcess IsNot Nothing AndAlso ApplicationManager.Application.CurrentDb IsNot Nothing _
                    AndAlso ApplicationManager.Application.DBEngine.Workspaces.Item(0).Databases.Count <> 0 Then

                    ' demande à l'utilisateur de fermer manuellement tous les autres fichiers  
                    With content
                        ' Message and title come from resource keys, so the displayed text depends
                        ' on the resource file, not on this code.
                        .Message = Resources.AuResources.GetStringValue("General_Message_AO")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With

                    ' Trace
                    Tools.TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")

                    ' Impossible de continuer sans avoir résolu la problématique du fichier non sauvegardé
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)

                Else ' aucun fichier est ouvert

                    ' Trace
                    Tools.TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")

                    ' Renvoi l'information de possibilité de poursuite
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                Trace.TraceError("Error : " & Excep.ToString)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")

                ' Levé d'une exception
                Throw Excep
            End Try

        End Function

        ' suppression des fichiers personnels users dans les dossiers JALRALOR Exercice
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal workingFolder As String) As ReadyState

            Dim content As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")

            ' Deletion is handed to DeleteComplete. False means at least one file still could not
            ' be deleted after a retry, which produces the manual-action dialog. True gives Ok,
            ' and this includes the case where the folder does not exist.
            Try

                If Not DeleteComplete(workingFolder) Then

                    ' demande à l'utilisateur de fermer manuellement tous les autres fichiers  
                    With content
                        .Message = Resources.AuResources.GetStringValue("General_Message_AP")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With

                    ' Trace
                    Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")

                    ' Impossible de continuer sans avoir résolu la problématique du fichier non supprimé
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)

                Else ' aucun fichier est ouvert

                    ' Trace
                    Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")

                    ' Renvoi l'information de possibilité de poursuite
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR Exercice", ex)
                Trace.TraceError("Error : " & Excep.ToString)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")

                ' Levé d'une exception
                Throw Excep
            End Try


        End Function

        ''' <summary>
        ''' Tâches communes à réaliser à la fin de chaque AU
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Function CommonTasks() As ReadyState

            ' content stays Nothing unless the IsBusy branch needs a dialog.
            Dim content As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
            Dim state As ApplicationManager.EnuApplicationSate

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "CommonTasks")

            Try
                ' Vérification que l'application est toujours ouverte
                state = ApplicationManager.IsApplicationAlive
                ' The result depends on IsApplicationAlive. Ok falls out of the Select and returns
                ' Ok. IsBusy returns a warning dialog and waits for the user. NotVisible closes
                ' the application and returns None. Any other state returns None without doing
                ' anything.
                Select Case state
                    Case ApplicationManager.EnuApplicationSate.Ok
                        ' Rien à faire
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ' message de problème applicatif
                        content = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        With content
                            .Message = Resources.AuResources.GetStringValue("General_Message_AL")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        ' Trace
                        Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)
                    Case ApplicationManager.EnuApplicationSate.NotVisible
                        ' Fermeture de l'application
                        ApplicationManager.CloseApplication()
                        ' The application has already been closed here, so the caller gets None
                        ' instead of Ok.
                        Return New ReadyState(ReadyState.EnuReadyState.None)
                    Case Else
                        ' Renvoi l'information de possibilité de poursuite
                        Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)
                End Select

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks", "OK")

                ' Renvoi l'information de possibilité de poursuite
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune du testcomplete de chaque AU", ex)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Trace.TraceError("Error : " & Excep.ToString)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks")

                ' Levé d'une exception
                Throw Excep
            End Try

        End Function

        Friend Shared Function finalTasks(ByVal folderPath As String) As ReadyState

            Dim content As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
            Dim com As New Tools.Common

            ' Trace
            Tools.TraceHelp.DebutTrace("TestComplete", "finalTasks")

            ' The order matters: ApplicationManager is disposed first, then the code waits 500 ms,
            ' and only then is the folder emptied, so emptying happens after Access has been
            ' released.
            Try

                ' fermeture de l'application
                ApplicationManager.Dispose()

                ' suppression des fichiers temporaires dans le dossier JALRALOR Exercice
                Thread.Sleep(500)

                ' If emptyTheFolder throws anything other than a WindowsApplicationException, the
                ' exception is wrapped with FinalTasks_Error. Ok is therefore returned only when
                ' emptying finishes without throwing.
                com.emptyTheFolder(folderPath)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "finalTasks", "OK")
                ' Renvoi l'information de possibilité de poursuite
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "finalTasks")

                ' Rethrow
                Throw
            Catch ex As Exception
                Dim Excep As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode finalTasks du TestComplete d'une AU", ex)
                Excep.ErrorNumber = enuExceptionNumber.TestComplete_FinalTasks_Error
                Trace.TraceError("Error : " & Excep.ToString)

                ' Trace
                Tools.TraceHelp.FinTrace("TestComplete", "finalTasks")

                ' Levé d'une exception
                Throw Excep
            End Try

        End Function

        ' suppression des fichiers temporaires dans un dossier donné en paramétres avec tous ces sous dossiers
        Private Shared Function DeleteComplete(ByVal pathFile As String) As Boolean
            Dim Tabfile As String()
            Dim currentFile As FileInfo

            Tools.TraceHelp.DebutTrace("TestComplete", "DeleteComplete")

            ' A missing folder counts as success, and the function returns True with nothing
            ' deleted.
            If Directory.Exists(pathFile) Then
                ' Files are collected recursively from every subfolder, and folders themselves are
                ' never removed.
                Tabfile = Directory.GetFiles(pathFile, "*", SearchOption.AllDirectories)

                Dim element As String
                For Each element In Tabfile
                    ' Three kinds of files are kept, and all checks ignore case: files whose path
                    ' relative to pathFile contains "enitmp_", files whose full path contains
                    ' "thumbs.db", and files whose full path contains the destination name from
                    ' the resource File_DestinationName_1 with ".accdb" and "mdb" removed. For
                    ' example, with pathFile "C:\Ex" and file "C:\Ex\Sub\EniTmp_a.txt",
                    ' Substring(6) gives "Sub\EniTmp_a.txt", so that file is kept. pathFile is
                    ' expected to have no trailing separator.
                    If Not element.Substring(pathFile.Length + 1).ToLower.Contains("enitmp_") And Not element.ToLower.Contains("thumbs.db") And Not element.ToLower.Contains(Resources.AuResources.GetStringValue("File_DestinationName_1").Replace(".accdb", "").Replace("mdb", "").ToLower) Then
                        currentFile = New FileInfo(element)
                        ' If the first delete fails, the code waits one second and tries once
                        ' more, but only if the file still exists. A file that disappears in the
                        ' meantime counts as deleted.
                        Try
                            currentFile.Delete()
                        Catch ex As Exception
                            ' On retente la supression au cas où le fichier est ouvert par un autre process (ex. : ouverture par Windows Desktop Search ...)
                            Thread.Sleep(1000)
                            Try
                                If currentFile.Exists Then
                                    currentFile.Delete()
                                End If
                            Catch ex2 As Exception
                                Tools.TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                                ' The function stops at the first file that still cannot be
                                ' deleted. Any files after it in the list are not attempted.
                                Return False
                            End Try
                        End Try
                    End If
                Next
            End If
            ' True means every file that passed the filter was deleted or had already disappeared.
            Tools.TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function

        ' fonction qui retourne si l'objet courant est ouvert
        Private Shared Function isCurrentObjectOpened() As Boolean
            Dim i As Integer

            Tools.TraceHelp.DebutTrace("TestComplete", "isCurrentObjectOpened")

            ' SysCmd with acSysCmdGetObjectState returns a set of state flags for the active
            ' object, and 0 means the object is not open. Any nonzero value counts as open. For
            ' example, 3 (open plus unsaved changes) returns True and keeps the closing loop in
            ' CloseWorkingFile running.
            i = CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, ApplicationManager.Application.CurrentObjectType, ApplicationManager.Application.CurrentObjectName))

            If i = 0 Then
                Tools.TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "False")

                Return False
            Else
                Tools.TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "True")

                Return True
            End If
        End Function


    End Class
End Namespace
