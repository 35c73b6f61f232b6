' Shared steps that check, tidy and release the Access instance driven by ApplicationManager
' around an assigned unit. They probe whether the application is usable, close the working
' database, detect databases still open, empty user folders, restore registry settings and dispose
' the application. Steps that may need the user return a ReadyState that is Ok, None, or
' ShowDialogAndWaitForManualAction carrying a warning MessageBoxContent built from resource
' strings. Entry and exit are written through TraceHelp.DebutTrace and FinTrace. The Friend
' methods with a Try block let WindowsApplicationException pass unchanged, and wrap any other
' exception in a new one tagged with an enuExceptionNumber value and logged through
' Trace.TraceError.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Threading
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.UserParameters

Namespace My.Component

    Friend NotInheritable Class TestComplete

#Region "Enumeration"

        ''' <summary>
        ''' Gestion des numéros d'exception du TestComplete
        ''' </summary>
        Private Enum enuExceptionNumber
            ''' <summary>
            ''' These values go into ErrorNumber of the WindowsApplicationException built in a
            ''' method's catch-all block, so the log identifies which step failed.
            ''' </summary>
            TestComplete_restoreparamuser_error = 74685787
            TestComplete_closeworkingfile_error = 74685788
            TestComplete_commontasks_error = 74685789
            TestComplete_finaltasks_error = 74685790
            TestComplete_closeallfilesinenifolder_error = 74685791
            TestComplete_restoreparamdatabase_error = 74685792
            TestComplete_closeotherfiles_error = 74685793
            TestComplete_closeallfilesinenifolders_error = 74685794
        End Enum
#End Region

#Region "Restore Parameters"

        Friend Shared Sub RestoreParamDatabase(ByVal userParameters As UserParameters)

            TraceHelp.DebutTrace("TestComplete", "RestoreParamDatabase")

            TraceHelp.FinTrace("TestComplete", "RestoreParamDatabase")

        End Sub


        ''' <summary>
        ''' Writes saved user settings back to the registry: first ScreenTipScheme under the current
        ''' user's Office 16.0 Toolbars key, then the trust-center value through
        ''' Tools.Common.restoreTrustCenterRegKey. A Nothing argument skips everything, and a
        ''' Nothing ShowToolTips skips only the tooltip step.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal userParameters As UserParameters)

            Dim toolbarsKey As Microsoft.Win32.RegistryKey = Nothing

            ' Used only at the end of the Try, to restore the trust-center value.
            Dim brTrustCenter As New Tools.Common()

            TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

            Try


                If userParameters IsNot Nothing Then


                    'valeur affichage tooltips
                    If userParameters.ShowToolTips IsNot Nothing Then

                        'ouvre la clé dans la base de registre
                        toolbarsKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars", True)

                        ' OpenSubKey gives Nothing when the key is absent, so no key is created.
                        ' The ScreenTipScheme value is also overwritten only when it already
                        ' exists, and it is written as a DWORD.
                        If toolbarsKey IsNot Nothing Then
                            'vérifie s'il y a une valeur pour le screentips
                            If toolbarsKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                                'réécrit dans la base de registre la valeur originale du screentips
                                toolbarsKey.SetValue("ScreenTipScheme", userParameters.ShowToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                            End If
                            'ferme la clé
                            toolbarsKey.Close()
                        End If

                    End If

                    'restore les paramêtres de la zone sensible consernant l'acces aux macros vba
                    brTrustCenter.restoreTrustCenterRegKey(userParameters.regTrustedBar_Value)

                End If

            Catch wae As WindowsApplicationException

                ' The exit trace is written before rethrowing so each DebutTrace still has a
                ' matching FinTrace. The bare Throw keeps the original stack trace and error
                ' number.
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw
            Catch ex As Exception
                ' Any other failure, for instance from the registry or the trust-center call, is
                ' wrapped with the restoreparamuser number and logged.
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode RestoreParamUser du TestComplete", ex)
                appEx.ErrorNumber = TestComplete.enuExceptionNumber.TestComplete_restoreparamuser_error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw appEx
            End Try

            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
        End Sub


#End Region

#Region "Close File"

        ''' <summary>
        ''' Ferme le fichier de travail de la Component
        ''' </summary>
        ''' <param name="workingFile">Nom du path fichier de travail</param>
        Friend Shared Sub CloseWorkingFile(ByVal workingFile As String, ByVal paths As Paths)

            TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")

            Try

                ' Acts only when Access has a current database and the default workspace holds at
                ' least one open database. Databases.Count is converted to Boolean, so any nonzero
                ' count passes.
                If ApplicationManager.Application.CurrentDb IsNot Nothing AndAlso ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count Then

                    ' The open database name is normalised through formatLocalSkyDrivePath and
                    ' encodePath, then compared case-insensitively with workingFile, so a
                    ' different database stays open. A Nothing workingFile makes ToLower fail and
                    ' ends in the closeworkingfile error.
                    If paths.encodePath(paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb.Name, "")).ToLower = workingFile.ToLower Then
                        'Tant qu'il y a un élement ouvert dans Access
                        While isCurrentObjectOpened()
                            ' Each pass closes the active object without saving (acSaveNo), with
                            ' UserControl switched off for the close and back on afterwards. The
                            ' loop repeats until isCurrentObjectOpened reports that the current
                            ' object is closed.
                            If ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acDataAccessPage Then
                                ApplicationManager.Application.UserControl = False
                                ApplicationManager.Application.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acDefault, , Microsoft.Office.Interop.Access.AcCloseSave.acSaveNo)
                                ApplicationManager.Application.UserControl = True
                            End If
                        End While
                        'Forcer la fermeture de la base
                        ApplicationManager.Application.UserControl = False
                        ' Once no object is open, the database itself is closed under the same
                        ' UserControl switch.
                        ApplicationManager.Application.CloseCurrentDatabase()
                        ApplicationManager.Application.UserControl = True

                        ' Pauses half a second after the database is closed, before control
                        ' returns to the caller.
                        Threading.Thread.Sleep(500)
                    End If

                End If

            Catch wae As WindowsApplicationException

                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                appEx.ErrorNumber = TestComplete.enuExceptionNumber.TestComplete_closeworkingfile_error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw appEx

            End Try

            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
        End Sub

        ''' <summary>
        ''' Ferme tous les autres fichiers Access non enregistrés situé dans les dossiers User
        ''' </summary>
        ''' <remarks>OK</remarks>
        Friend Shared Function CloseOtherFiles() As ReadyState
            Dim messageBoxError As New MessageBoxContent

            TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")

            Try

                ' Closes nothing itself. When the Access process exists and a database is still
                ' open, it returns a warning dialog request with the General_Message_AO text so
                ' the user can close it; otherwise it returns Ok. AndAlso stops before Application
                ' is touched when getProcess is Nothing.
                If ApplicationManager.getProcess IsNot Nothing AndAlso ApplicationManager.Application.CurrentDb IsNot Nothing AndAlso
                    ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count Then

                    messageBoxError.Message = Resources.AuResources.GetStringValue("General_Message_AO")
                    messageBoxError.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxError.Buttons = MessageBoxButtons.OK
                    messageBoxError.Icon = MessageBoxIcon.Warning

                    ' Each early return writes its own exit trace with the outcome label, so the
                    ' trace shows which ReadyState was produced.
                    TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxError)
                End If

                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch jalralor As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                Trace.TraceError("Error : " & appEx.ToString)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_closeotherfiles_error
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw appEx
            End Try

        End Function

        ''' <summary>
        ''' Ferme toutes les instances des fichiers utilisateurs ouverts, situés dans les dossiers JALRALOR dans Documents\Jalralor Exercices
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal workingFolder As String) As ReadyState
            Dim messageBoxError As New MessageBoxContent

            TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")

            Try

                ' DeleteComplete reports False only when a file still cannot be deleted after its
                ' retry, and that becomes a warning dialog request. A missing workingFolder counts
                ' as success and gives Ok.
                If Not DeleteComplete(workingFolder) Then
                    messageBoxError.Message = Resources.AuResources.GetStringValue("General_Message_AP")
                    messageBoxError.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxError.Buttons = MessageBoxButtons.OK
                    messageBoxError.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")

                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxError)
                End If

                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch jalralor As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR Exercice", ex)
                Trace.TraceError("Error : " & appEx.ToString)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_closeallfilesinenifolders_error
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw appEx
            End Try
        End Function
#End Region


#Region "Common Tasks"

        ''' <summary>
        ''' Methode pour vérifier s'il y a une annulation de l'autrefois activé, et nettoyer la Component
        ''' </summary>
        Friend Shared Function CommonTasks() As ReadyState

            '' Déclaration de l'objet messagebox
            Dim messageBoxError As MessageBoxContent = Nothing

            TraceHelp.DebutTrace("TestComplete", "CommonTasks")

            Try

                ' Turns the application state into a ReadyState. IsBusy asks for a warning dialog,
                ' NotVisible closes the application and gives None, Ok gives Ok, and any other
                ' state gives None.
                Select Case ApplicationManager.IsApplicationAlive

                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ''L'application est occupé; on envoie un message pour prévenir l''utilisateur et ne pas continuer l'execution du testcomplete
                        messageBoxError = New MessageBoxContent
                        messageBoxError.Message = Resources.AuResources.GetStringValue("General_Message_AL")
                        messageBoxError.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        messageBoxError.Buttons = MessageBoxButtons.OK
                        messageBoxError.Icon = MessageBoxIcon.Warning

                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")

                        ' The MessageBoxContent travels inside the ReadyState; showing it and
                        ' waiting for the user is left to the caller.
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxError)

                    Case ApplicationManager.EnuApplicationSate.NotVisible

                        ' A running but hidden application is closed rather than reused, and None
                        ' is returned instead of Ok.
                        ApplicationManager.CloseApplication()

                        Return New ReadyState(ReadyState.EnuReadyState.None)

                    Case ApplicationManager.EnuApplicationSate.Ok
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "OK")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    Case Else

                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                End Select

            Catch jalralor As WindowsApplicationException

                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw

            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune du testcomplete de chaque AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_commontasks_error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw appEx
            End Try

        End Function

        ''' <summary>
        ''' Méthode générique de type Close
        ''' </summary>
        Friend Shared Function finalTasks(ByVal folderPath As String) As ReadyState

            Dim tool As New Tools.Common

            TraceHelp.DebutTrace("TestComplete", "finalTasks")

            Try
                ' ApplicationManager is disposed before folderPath is emptied through
                ' Tools.Common.emptyTheFolder. A failure in either step goes to the catch blocks,
                ' and Ok is not returned.
                ApplicationManager.Dispose()
                tool.emptyTheFolder(folderPath)

                TraceHelp.FinTrace("TestComplete", "finalTasks", "OK")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch jalralor As WindowsApplicationException

                TraceHelp.FinTrace("TestComplete", "finalTasks")

                Throw

            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode finalTasks du TestComplete d'une AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_finaltasks_error
                Trace.TraceError("Error : " & appEx.ToString)

                TraceHelp.FinTrace("TestComplete", "finalTasks")

                Throw appEx
            End Try

        End Function

#End Region

#Region "Fonction especes"

        ''' <summary>
        ''' Suppression de tous les fichiers du dossier User
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal pathFile As String) As Boolean

            TraceHelp.DebutTrace("TestComplete", "DeleteComplete")

            ' A missing folder is not an error: no file is touched and True is returned.
            If Directory.Exists(pathFile) Then

                ' AllDirectories makes the scan recursive, so files in every subfolder are
                ' candidates too.
                For Each pathFound As String In Directory.GetFiles(pathFile, "*", SearchOption.AllDirectories)

                    ' Keeps files whose path below pathFile contains enitmp_, any path containing
                    ' thumbs.db, and any path containing the lower-cased File_DestinationName_1
                    ' resource name with its extension text stripped. For example, with pathFile
                    ' C:\W, C:\W\a\enitmp_x.txt is kept while C:\W\a\x.txt is deleted unless it
                    ' matches that resource name. Substring skips pathFile plus one separator
                    ' character, so pathFile is expected without a trailing separator.
                    If Not pathFound.Substring(pathFile.Length + 1).ToLower.Contains("enitmp_") And Not pathFound.ToLower.Contains("thumbs.db") And Not pathFound.ToLower.Contains(Resources.AuResources.GetStringValue("File_DestinationName_1").Replace(".accdb", "").Replace("mdb", "").ToLower) Then

                        Dim fi As New IO.FileInfo(pathFound)

                        Try
                            ' FileInfo.Delete does nothing when the file is already gone, but
                            ' throws when the file is locked or read-only, which leads to the
                            ' retry below.
                            fi.Delete()
                        Catch ex As Exception
                            ' A failed delete is retried once after one second, and only if the
                            ' file still exists. A second failure stops the scan at once and
                            ' returns False, leaving the remaining files in place.
                            Thread.Sleep(1000)

                            Try
                                'On vérifie si il existe toujours
                                If fi.Exists Then fi.Delete()
                            Catch ex2 As Exception
                                TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                                Return False
                            End Try
                        End Try

                    End If

                Next
            End If

            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")

            Return True
        End Function

        ''' <summary>
        ''' Permet de savoir si au moins un objet de l'application est ouvert
        ''' </summary>
        Private Shared Function isCurrentObjectOpened() As Boolean
            TraceHelp.DebutTrace("TestComplete", "isCurrentObjectOpened")

            ' SysCmd with acSysCmdGetObjectState returns 0 when the object named by
            ' CurrentObjectType and CurrentObjectName is not open; any nonzero state counts as
            ' open.
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, ApplicationManager.Application.CurrentObjectType, ApplicationManager.Application.CurrentObjectName)) = 0 Then
                TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "False")
                Return False
            Else
                TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "True")
                Return True
            End If
        End Function

#End Region

    End Class
End Namespace
