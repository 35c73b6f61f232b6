' Performs the end-of-test cleanup: it restores user settings and registry values, closes leftover
' dialog boxes and windows, and deletes the files left in the working and template folders.
' CommonTasks, FinalTasks, CloseFile and CloseAllFilesInJalralorFolders report their outcome as a
' ReadyState. Ok lets the caller go on, some other states carry a warning message for the user,
' and None means nothing further is done. FinalTasks hands off to CloseAllFilesInJalralorFolders,
' which relies on DeleteComplete once per folder. Each Friend method opens a trace on entry and
' passes a WindowsApplicationException through unchanged, while any other exception is wrapped
' under that method's own error number.
Option Strict On
Option Explicit On

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace My.Component
    Friend NotInheritable Class TestComplete

#Region "Declarations"

        ''' <summary>
        ''' Each value goes into ErrorNumber when its method wraps an unexpected error.
        ''' DeleteComplete has no number, so its errors surface under
        ''' CloseAllFilesInJalralorFolder_Error.
        ''' </summary>
        Friend Enum enuExceptionNumber
            TestComplete_RestoreParamUser_Error = 74541714
            TestComplete_CommonTasks_Error = 74541715
            TestComplete_CloseFile_Error = 74541716
            TestComplete_FinalTasks_Error = 74541717
            TestComplete_RestoreRegistryValues_Error = 74541718
            TestComplete_CloseAllFilesInJalralorFolder_Error = 74542122
        End Enum

        ''' <summary>
        ''' The tool objects are Shared, so every call to any method of this class works with the
        ''' same instances.
        ''' </summary>
        Private Shared common As Tools.Common = New Tools.Common
        Private Shared jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
        Private Shared dialogBox As Tools.DialogBox = New Tools.DialogBox
        Private Shared Registry As Tools.Registry = New Tools.Registry

        ''' <summary>
        ''' The private constructor leaves the class as a holder of Shared members only.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Test Complete"

        ''' <summary>
        ''' Restauration des valeurs du registre modifiées pendant le test
        ''' </summary>
        Friend Shared Sub RestoreRegistryValues(ByVal userParameters As Tools.UserParameters)

            Dim mruRegKey As Microsoft.Win32.RegistryKey = Nothing ' clé registre des derniers fichiers utilisés

            Tools.TraceHelp.DebutTrace("TestComplete", "RestoreRegistryValues")

            Try

                ' A Nothing userParameters turns the method into a no-op apart from tracing, so it
                ' can be called even when nothing was saved.
                If (Not userParameters Is Nothing) Then

                    'Suppression des derniers recherches du menu search mruvalues
                    If (userParameters.quickSearch) Then
                        ' The find/replace history is cleared only when quickSearch is set; the
                        ' MRU restore below runs either way.
                        Registry.deleteFindReplace()
                    End If

                    ' ouverture de la clé registre des derniers fichiers utilisés
                    mruRegKey = Registry.getMruRegKey()

                    ' restaurer les valeurs du menu fichier
                    Registry.restoreMruValues(mruRegKey, userParameters)

                End If

            Catch ex As WindowsApplicationException

                ' An already wrapped error keeps its own ErrorNumber, and the bare Throw keeps its
                ' original stack trace.
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")
                Throw

            Catch ex As Exception

                ' Any other exception is wrapped, traced and numbered, so callers only ever catch
                ' WindowsApplicationException from this method.
                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreRegistryValues pour la restauration des valeurs dans le registre", ex)
                Trace.TraceError("Error : " & newex.ToString())
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_RestoreRegistryValues_Error)
                Throw newex

            End Try

            Tools.TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")

        End Sub

        ''' <summary>
        ''' Procedure de restauration des parametres utilisateurs.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal userParameters As Tools.UserParameters)

            Tools.TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

            Try

                If (Not userParameters Is Nothing) Then

                    ' Default folders are restored only when countExplorers is above zero. With
                    ' zero, that step is skipped but Keep Offline is still restored.
                    If (userParameters.countExplorers > 0) Then
                        common.restoreDefaultFolder(userParameters)
                    End If

                    ' Restauration de la valeur de Keep Offline dans le registre
                    Registry.KeepOffline(userParameters.keepOfflineValue)

                End If

            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw

            Catch ex As Exception

                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreParamUser pour la vérification sur la restauration des paramètres utilisateurs", ex)
                Trace.TraceError("Error : " & newex.ToString())
                Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_RestoreParamUser_Error)
                Throw newex

            End Try

            Tools.TraceHelp.FinTrace("TestComplete", "RestoreParamUser")

        End Sub

        ''' <summary>
        ''' Réalise les tâches de fin de vérification s'appliquant à toutes les AU
        ''' </summary>
        ''' <returns>objet ReadyState</returns>
        Friend Shared Function CommonTasks() As ReadyState

            ' Stays Nothing except in the IsBusy branch, where it is built and returned with the
            ' state.
            Dim messageBoxContent As V1.Forms.MessageBoxContent = Nothing

            Tools.TraceHelp.DebutTrace("TestComplete", "CommonTasks")

            Try

                ' The application state chooses the result. Ok leaves the Select and reaches the
                ' Ok return below after the dialog cleanup. IsBusy asks the user to act manually.
                ' NotConnected closes the application and returns None. Any other state returns
                ' None without closing anything.
                Select Case ApplicationManager.IsApplicationAlive()

                    Case ApplicationManager.EnuApplicationSate.Ok
                        ' fermeture des boîtes de dialogue exclues
                        If Not dialogBox.closeExcludeDialogBox(ApplicationManager.getProcess.MainWindowHandle) Then
                            dialogBox.closeExcludeDialogBox(dialogBox.desktopWindow())
                        End If

                    Case ApplicationManager.EnuApplicationSate.IsBusy

                        messageBoxContent = New V1.Forms.MessageBoxContent
                        messageBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_AL")
                        messageBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        messageBoxContent.Buttons = MessageBoxButtons.OK
                        messageBoxContent.Icon = MessageBoxIcon.Exclamation

                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        ' Returning here skips the dialog cleanup while the application is busy;
                        ' the message box content travels inside the state for the caller to
                        ' display.
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

                    Case ApplicationManager.EnuApplicationSate.NotConnected

                        ApplicationManager.CloseApplication(True)
                        Trace.TraceInformation("Retour : None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                    Case Else

                        Trace.TraceInformation("Retour : None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                End Select

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw

            Catch ex As Exception

                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.CommonTasks pour chaque AU", ex)
                Trace.TraceError("Error : " & newex.ToString())
                Tools.TraceHelp.FinTrace("TestComplete", "CommonTasks")
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_CommonTasks_Error)
                Throw newex

            End Try

        End Function

        ''' <summary>
        ''' Tâches à accomplir pour la finalisation du TestComplete de la question
        ''' </summary>
        Friend Shared Function FinalTasks(ByVal paths As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths) As ReadyState

            Dim dialogBox As New Tools.DialogBox
            Dim state As ReadyState = New ReadyState(ReadyState.EnuReadyState.Ok)

            Tools.TraceHelp.DebutTrace("TestComplete", "FinalTasks")

            Try

                ' Windows and exercise items are handled before any file deletion. The working
                ' folder is emptied here, then swept again together with the template folder by
                ' CloseAllFilesInJalralorFolders.
                jalralorManager.closeAllJalralorWindows()
                jalralorManager.deleteJalralorExerciceItems()
                ' A Nothing paths fails at this line and surfaces as
                ' TestComplete_FinalTasks_Error.
                common.emptyTheFolder(paths.Workingfolder)

                ' fermeture de toutes les pièces jointes ouvertes au cour du test
                state = CloseAllFilesInJalralorFolders(paths.Workingfolder, paths.TemplateFolder, Resources.AuResources)

                ' Either branch hands the caller the state from CloseAllFilesInJalralorFolders.
                If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace("FinalTasks", "TestComplete")
                    Return state
                End If

                Return state

            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace("TestComplete", "FinalTasks")
                Throw

            Catch ex As Exception

                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction TestComplete.FinalTasks pour la finalisation du TestComplete de la question", ex)
                Trace.TraceError("Error : " & newex.ToString())
                Tools.TraceHelp.FinTrace("TestComplete", "FinalTasks")
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_FinalTasks_Error)
                Throw newex

            End Try

        End Function

        ''' <summary>
        ''' Vérifie si une pièce jointe est déjà ouverte et demande sa fermeture
        ''' </summary>
        Friend Shared Function CloseFile(ByVal nameWindow As String, ByVal processName As String) As ReadyState

            ' Built up front but filled in only when a matching window is found.
            Dim messageBoxContent As V1.Forms.MessageBoxContent = New V1.Forms.MessageBoxContent
            Dim dialogTools As Tools.DialogBox = New Tools.DialogBox

            Tools.TraceHelp.DebutTrace("TestComplete", "CloseFile")

            Try

                ' Récupère les processus de l'application
                Dim instancesOfWord() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(processName)


                For Each document As System.Diagnostics.Process In instancesOfWord

                    ' This is a case-insensitive substring test on the text read from each main
                    ' window. For example, nameWindow "Annexe" matches the text "annexe.txt -
                    ' editor". The first match returns at once, so only one warning is produced
                    ' however many windows match.
                    If dialogTools.GetText(document.MainWindowHandle).ToLower.Contains(nameWindow.ToLower) Then

                        messageBoxContent.Message = Resources.AuResources.GetStringValue("General_Message_AO")
                        messageBoxContent.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        messageBoxContent.Buttons = MessageBoxButtons.OK
                        messageBoxContent.Icon = MessageBoxIcon.Exclamation

                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                    End If

                Next

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace("TestComplete", "CloseFile")
                Throw

            Catch ex As Exception

                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant durant l'appel de la fonction TestComplete.CloseFile pour la fermeture de la pièce jointe du point 108", ex)
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_CloseFile_Error)
                Trace.TraceError("Error : " & newex.ToString())
                Tools.TraceHelp.FinTrace("TestComplete", "CloseFile")
                Throw newex

            End Try

        End Function

        ''' <summary>
        ''' Fermeture de tous les fichiers utilisateurs des dossiers de travail et de modèles
        ''' </summary>
        ''' <returns>objet readystate</returns>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As V1.ResourceManager) As ReadyState

            ' Messages come from the resource manager passed in; FinalTasks passes
            ' Resources.AuResources.
            Dim messageBoxContent As V1.Forms.MessageBoxContent = New V1.Forms.MessageBoxContent

            Tools.TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")

            Try

                ' Or, unlike OrElse, evaluates both calls, so the template folder is still swept
                ' after the working folder fails. Example: a locked file in the working folder
                ' makes the first call return False, the template folder is still cleaned, and the
                ' result is ShowDialogAndExit.
                If Not DeleteComplete(sPathWorkingfile) _
                    Or Not DeleteComplete(sPathTemplateFile) Then

                    messageBoxContent.Message = resources.GetStringValue("General_Message_AO")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Exclamation

                    Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndCallTestComplete")
                    ' This returns ShowDialogAndExit, whereas CloseFile and CommonTasks ask for
                    ' ShowDialogAndWaitForManualAction.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, messageBoxContent)

                End If

                Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw

            Catch ex As Exception

                Dim newex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                Trace.TraceError("Error : " & newex.ToString())
                newex.ErrorNumber = CInt(enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolder_Error)
                Tools.TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw newex

            End Try

        End Function

#End Region

#Region "Tool"

        ''' <summary>
        ''' Suppression des fichiers des fichiers utilisateurs
        ''' </summary>
        ''' <returns>booleanne</returns>
        Private Shared Function DeleteComplete(ByVal pathFile As String) As Boolean

            ' Reused for each path in the loop; after an early False it still points at the file
            ' that could not be deleted.
            Dim file As IO.FileInfo

            Tools.TraceHelp.DebutTrace("TestComplete", "DeleteComplete")

            ' A missing folder counts as success, so an absent folder never turns the result into
            ' a warning.
            If IO.Directory.Exists(pathFile) Then

                ' Files in every subfolder are included; the directories themselves are left in
                ' place.
                For Each chemin As String In IO.Directory.GetFiles(pathFile, "*", IO.SearchOption.AllDirectories)

                    ' This is a case-insensitive test on the full path, so any path containing
                    ' thumbs.db is skipped, even when the match is in a folder name.
                    If Not chemin.ToLower.Contains("thumbs.db") Then

                        file = New IO.FileInfo(chemin)

                        Try

                            file.Delete()

                        Catch ex As Exception

                            ' A failed delete gets exactly one retry, one second later. If the
                            ' file no longer exists by then, it counts as deleted.
                            System.Threading.Thread.Sleep(1000)

                            Try

                                If file.Exists Then
                                    file.Delete()
                                End If

                            Catch ex1 As Exception

                                Tools.TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                                ' The first file that fails twice ends the sweep. Files not yet
                                ' visited stay in place, and the caller treats the folder as not
                                ' cleaned.
                                Return False

                            End Try

                        End Try

                    End If

                Next

            End If

            Tools.TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")

            Return True

        End Function

#End Region

    End Class

End Namespace
