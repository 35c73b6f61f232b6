' Prepares and cleans up the PowerPoint session around an exercise. Shared methods restore the
' user's PowerPoint folder and tooltip registry settings, close or set aside open presentations,
' empty the working and template folders, and close Explorer windows that show the exercise
' folder. Check methods report their outcome as a ReadyState: Ok, None, or
' ShowDialogAndWaitForManualAction carrying a warning MessageBoxContent built from resource
' strings. Presentations that are set aside are saved under an "enitmp_" name numbered by
' randomNumber, and DeleteComplete skips such names so those copies survive the purge. CommonTasks
' sets the shared isReleased flag when it closes a hidden presentation, and
' QuitAppForHiddenPresentation quits PowerPoint only while that flag is set. In most methods
' unexpected errors are wrapped with a numbered code, traced and rethrown, while
' CloseAllFilesWithName and CloseExplorerWindow only log them as warnings.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Threading
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32

Namespace My.Component
    ''' <summary>
    ''' Holds only shared members; the private constructor below keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class TestComplete
        Private Sub New()
        End Sub

#Region "Enumérations"
        ''' <summary>
        ''' Codes put into ErrorNumber on the exception each method builds when it wraps an
        ''' unexpected error; CloseAllFilesWithName sets none.
        ''' </summary>
        Friend Enum enuExceptionNumber
            TestComplete_restoreparamapplication_error = 74532335
            TestComplete_restoreparampresentation_error = 74532336
            TestComplete_closeworkingfile_error = 74532337
            TestComplete_closeotherfiles_error = 74532338
            TestComplete_commontasks_error = 74532339
            TestComplete_closeallfilesinenifolders_error = 74532340
            TestComplete_closenewfilescreated_error = 74532341
            TestComplete_finaltasks_error = 74532342
            TestComplete_closeexplorerwindow_error = 74531427
        End Enum

#End Region

#Region " Variables "

        ''' <summary>
        ''' Shared flag across all callers in the process, set by CommonTasks once it has closed a
        ''' windowless presentation and read and reset by QuitAppForHiddenPresentation.
        ''' </summary>
        Private Shared isReleased As Boolean = False

#End Region


        ''' <summary>
        ''' Writes the user's saved PowerPoint folder settings and tooltip scheme back to the
        ''' registry; a Nothing userParameters leaves the registry untouched, and a missing key is
        ''' skipped.
        ''' </summary>
        Friend Shared Sub RestoreParamApplication(ByVal userParameters As UserParameters)
            Dim regKey As RegistryKey = Nothing
            Tracehelp.DebutTrace("TestComplete", "RestoreParamApplication")
            Try
                If userParameters IsNot Nothing Then

                    'DirectorySound
                    regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Powerpoint\RecentFolderList", True)
                    If regKey IsNot Nothing Then
                        ' An empty saved value means the user had none, so the value is removed
                        ' rather than written empty; passing False to DeleteValue means an already
                        ' absent value raises no error.
                        If userParameters.OldDefaultPath <> "" Then
                            regKey.SetValue("Default", userParameters.OldDefaultPath)
                        Else
                            regKey.DeleteValue("Default", False)
                        End If
                        If userParameters.OldSoundPath <> "" Then
                            ' Written as ExpandString so any environment variables in the saved
                            ' path stay expandable.
                            regKey.SetValue("SoundDir", userParameters.OldSoundPath, RegistryValueKind.ExpandString)
                        Else
                            regKey.DeleteValue("SoundDir", False)
                        End If
                        If userParameters.OldMultimediaPath <> "" Then
                            regKey.SetValue("MultimediaDir", userParameters.OldMultimediaPath)
                        Else
                            regKey.DeleteValue("MultimediaDir", False)
                        End If
                        If userParameters.OldPicturePath <> "" Then
                            regKey.SetValue("PictureDir", userParameters.OldPicturePath)
                        Else
                            regKey.DeleteValue("PictureDir", False)
                        End If
                        If userParameters.OldTemplatePath <> "" Then
                            regKey.SetValue("TemplateDir", userParameters.OldTemplatePath)
                        Else
                            regKey.DeleteValue("TemplateDir", False)
                        End If
                        regKey.Close()
                    End If

                    ' Affichage des tooltips
                    regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                    If Not regKey Is Nothing Then
                        ' ScreenTipScheme is only overwritten when it already exists, so a user
                        ' who never had the value does not gain one.
                        If Not regKey.GetValue("ScreenTipScheme") Is Nothing Then
                            regKey.SetValue("ScreenTipScheme", userParameters.DisplayToolTips, RegistryValueKind.DWord)
                        End If
                        regKey.Close()
                    End If
                End If
            Catch wae As WindowsApplicationException
                ' Application exceptions already wrapped lower down pass through unchanged; only
                ' the trace is closed.
                Tracehelp.FinTrace("TestComplete", "RestoreParamApplication")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", ex)
                ' Any other failure is wrapped with this method's error code, logged through Trace
                ' and rethrown, so the caller still sees the failure.
                appException.ErrorNumber = enuExceptionNumber.TestComplete_restoreparamapplication_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "RestoreParamApplication")
                Throw appException
            End Try
        End Sub

        Friend Shared Sub RestoreParamPresentation(ByVal userParameters As UserParameters)
            Tracehelp.DebutTrace("TestComplete", "RestoreParamPresentation")
            Try
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "RestoreParamPresentation")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au Presentation", ex)
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                appException.ErrorNumber = enuExceptionNumber.TestComplete_restoreparampresentation_error
                Tracehelp.FinTrace("TestComplete", "RestoreParamPresentation")
                Throw appException
            End Try
        End Sub

        ''' <summary>
        ''' Closes every open presentation whose name matches, ignoring case, one of the resource
        ''' strings File_DestinationName_1 to File_DestinationName_nbFile; with nbFile 2, both names
        ''' are compared with each open presentation. Returns Ok whenever nothing throws.
        ''' </summary>
        Friend Shared Function CloseWorkingFile(resources As V1.ResourceManager, Optional ByVal nbFile As Integer = 1) As ReadyState
            Dim pres As Presentation
            Tracehelp.DebutTrace("TestComplete", "CloseWorkingFile")
            Try
                For i As Integer = 1 To nbFile
                    For Each pres In ApplicationManager.Application.Presentations
                        If pres.Name.ToLower() = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower() Then
                            ' Every slide show window of the application is exited, not only the
                            ' one showing this presentation.
                            For Each slideShowSetting As SlideShowWindow In ApplicationManager.Application.SlideShowWindows
                                slideShowSetting.View.Exit()
                            Next
                            ' SaveAs moves the presentation onto an enitmp_ copy beside it, so the
                            ' file it was opened from keeps its content on disk, and
                            ' DeleteComplete later leaves that copy in place.
                            If Not pres.Final Then
                                ' WarningDeleteSignatures(False) returns True only when it had to
                                ' change the setting, and only in that case is it set back to
                                ' visible after the save.
                                Dim isVisible As Boolean = TestComplete.WarningDeleteSignatures(False)
                                pres.SaveAs(Path.Combine(pres.Path, ("enitmp_" & randomNumber(pres).ToString & ".pptx")), Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
                                If isVisible Then
                                    TestComplete.WarningDeleteSignatures(True)
                                End If
                            End If
                            ' With several windows open, each one is activated in turn and
                            ' disableBackstageMode is called for it between one-second pauses
                            ' before the presentation closes.
                            If pres.Windows.Count > 1 Then
                                For Each ww As DocumentWindow In pres.Windows
                                    ww.Activate()
                                    Thread.Sleep(1000)
                                    Dim commonTools As Tools.Common = New Tools.Common()
                                    commonTools.disableBackstageMode(resources)
                                    Thread.Sleep(1000)
                                Next
                            End If
                            pres.Close()
                        End If
                    Next
                Next
                Tracehelp.FinTrace("TestComplete", "CloseWorkingFile", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_closeworkingfile_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw appException
            End Try
        End Function

        ''' <summary>
        ''' Returns the General_Message_AO warning as soon as any presentation has a window or
        ''' unsaved changes; only presentations that are both hidden and saved are tolerated, and an
        ''' empty collection gives Ok.
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As V1.ResourceManager) As ReadyState
            Dim msgContent As MessageBoxContent = New MessageBoxContent()
            Tracehelp.DebutTrace("TestComplete", "CloseOtherFiles")
            Try
                ' Refreshes the cached process information before the presentations are
                ' enumerated.
                ApplicationManager.getProcess.Refresh()
                For Each pres As Presentation In ApplicationManager.Application.Presentations
                    If Not (pres.Windows.Count = 0 And pres.Saved = Microsoft.Office.Core.MsoTriState.msoTrue) Then
                        ' Each %crlf% placeholder in the resource text becomes a line break.
                        msgContent.Message = resources.GetStringValue("General_Message_AO").Replace("%crlf%", vbCrLf)
                        msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        msgContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                        msgContent.Icon = Windows.Forms.MessageBoxIcon.Warning
                        Tracehelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgContent)
                    End If
                Next
                Tracehelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_closeotherfiles_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw appException
            End Try
        End Function

        ''' <summary>
        ''' Branches on IsApplicationAlive: a busy application yields the General_Message_AL
        ''' warning, Ok runs the clean-up of the slide-library list, and any other state returns
        ''' None without touching anything.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As V1.ResourceManager) As ReadyState
            Dim msgContent As MessageBoxContent = Nothing
            Dim keyPRES As String = ""
            Dim regKey As RegistryKey = Nothing
            Dim recentFolders As StringDictionary = New StringDictionary()
            Tracehelp.DebutTrace("TestComplete", "CommonTasks")
            Try

                Select Case ApplicationManager.IsApplicationAlive()

                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        msgContent = New MessageBoxContent()
                        msgContent.Message = resources.GetStringValue("General_Message_AL")
                        msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        msgContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                        msgContent.Icon = Windows.Forms.MessageBoxIcon.Warning

                        Tracehelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgContent)

                    Case ApplicationManager.EnuApplicationSate.Ok
                        keyPRES = "Software\Microsoft\Office\15.0\Powerpoint\Slide Libraries\Taskpane MRU"
                        regKey = Registry.CurrentUser.OpenSubKey(keyPRES, True)
                        If Not regKey Is Nothing Then
                            ' Each registry value is keyed by its lower-cased data and carries its
                            ' value name, so a match found later can delete the right value; if
                            ' two values hold the same data, Add throws and the error is wrapped
                            ' like any other.
                            For Each value As String In regKey.GetValueNames()
                                recentFolders.Add(CStr(regKey.GetValue(value)).ToLower(), value)
                            Next
                            For Each fichier As String In recentFolders.Keys
                                For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                                    ' A presentation is closed when its full path occurs inside a
                                    ' recorded entry and it has no window; for example the entry
                                    ' c:\x\lib.pptx matches a hidden presentation C:\X\lib.pptx,
                                    ' since both sides are lower-cased.
                                    If Not (fichier.IndexOf(ApplicationManager.Application.Presentations.Item(i).FullName.ToLower) = -1) _
                                    And ApplicationManager.Application.Presentations.Item(i).Windows.Count = 0 Then
                                        ApplicationManager.Application.Presentations.Item(i).Close()
                                        ' Records that a hidden presentation was closed, so that
                                        ' QuitAppForHiddenPresentation can later quit the
                                        ' application.
                                        isReleased = True
                                        ' The matching recent-list value is deleted so the slide
                                        ' library list no longer points at the closed file.
                                        regKey.DeleteValue(recentFolders(fichier))
                                    End If
                                Next
                            Next
                            regKey.Close()
                        End If
                        Tracehelp.FinTrace("TestComplete", "CommonTasks", "Ok")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    Case Else
                        Tracehelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                End Select
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_commontasks_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "CommonTasks")
                Throw appException
            End Try
        End Function

        ''' <summary>
        ''' Empties the working file path and then the template folder; if the first deletion fails,
        ''' the second is skipped and the failure is reported with the final-tasks code.
        ''' </summary>
        Friend Shared Function FinalTasks(ByVal resources As V1.AssignedUnit.ResourceManager, _
                                          ByVal paths As Paths) As ReadyState
            Tracehelp.DebutTrace("TestComplete", "FinalTasks")
            Try
                ApplicationManager.deleteAllFilesAndFolders(paths.WorkingFile(resources))
                ApplicationManager.deleteAllFilesAndFolders(paths.TemplateFolder(resources))
                Tracehelp.FinTrace("TestComplete", "FinalTasks", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "FinalTasks")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation du testcomplete de la question", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_finaltasks_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "FinalTasks")
                Throw appException
            End Try
        End Function

#Region "Fonctions privées"

        ''' <summary>
        ''' Tries to empty both folders and asks the user to close the blocking files through
        ''' General_Message_AP when either folder still holds a file that cannot be deleted.
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal pathWorkingfile As String, ByVal pathTemplateFile As String, ByVal resources As V1.ResourceManager) As ReadyState
            Dim msgContent As MessageBoxContent = New MessageBoxContent()
            Tracehelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Try
                ' Or, not OrElse, is used, so the second folder is still emptied even when the
                ' first one fails.
                If DeleteComplete(pathWorkingfile) = False Or DeleteComplete(pathTemplateFile) = False Then
                    msgContent.Message = resources.GetStringValue("General_Message_AP").Replace("%crlf%", vbCrLf)
                    msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    msgContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                    msgContent.Icon = Windows.Forms.MessageBoxIcon.Warning
                    Tracehelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgContent)
                Else
                    Tracehelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_closeallfilesinenifolders_error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                Tracehelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw appException
            End Try
        End Function

        ''' <summary>
        ''' Deletes every file under pathFile, subfolders included, and returns False at the first
        ''' file that still cannot be deleted after one retry; a missing folder counts as success.
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal pathFile As String) As Boolean
            Dim files() As String
            Dim info As FileInfo
            Tracehelp.DebutTrace("TestComplete", "DeleteComplete")
            If Directory.Exists(pathFile) Then
                files = Directory.GetFiles(pathFile, "*", SearchOption.AllDirectories)
                For Each fileName As String In files
                    ' The enitmp_ test only looks at the part after the folder path, while the
                    ' thumbs.db test uses the full path; for pathFile C:\w, the file
                    ' C:\w\enitmp_3.pptx is tested as "enitmp_3.pptx" and is kept.
                    If fileName.Substring(pathFile.Length + 1).ToLower().Contains("enitmp_") = False _
                    And fileName.ToLower().Contains("thumbs.db") = False Then
                        info = New FileInfo(fileName)
                        Try
                            info.Delete()
                        Catch ex As Exception
                            ' A file still held by another process may be released shortly, so a
                            ' single retry follows a one-second pause, and a file that vanished
                            ' meanwhile is not treated as an error.
                            Thread.Sleep(1000)
                            Try
                                If info.Exists Then
                                    info.Delete()
                                End If
                            Catch ex1 As Exception
                                ' Files after the first one that cannot be deleted are left
                                ' untouched.
                                Tracehelp.FinTrace("TestComplete", "DeleteComplete", "False")
                                Return False
                            End Try
                        End Try
                    End If
                Next
            End If
            Tracehelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function

        ''' <summary>
        ''' Handles presentations that were never saved (empty Path) and are not in listNewFiles: it
        ''' empties their slides, saves them as an enitmp_ file in pathNewFile and closes them.
        ''' </summary>
        Friend Shared Sub CloseNewFilesCreated(ByVal listNewFiles As List(Of String), ByVal pathNewFile As String)
            Dim pres As Presentation = Nothing
            Tracehelp.DebutTrace("TestComplete", "CloseNewFilesCreated")
            Try
                ' Walks backwards because Close removes the presentation from the collection,
                ' which would shift the indices of a forward loop.
                For i As Integer = ApplicationManager.Application.Presentations.Count To 1 Step -1
                    If ApplicationManager.Application.Presentations(i).Path = String.Empty _
                    AndAlso Not listNewFiles.Contains(ApplicationManager.Application.Presentations(i).FullName) Then
                        pres = ApplicationManager.Application.Presentations(i)
                        ' Deletes slide 1 once per slide because each deletion renumbers the rest;
                        ' three slides take three deletions of the first one.
                        For j As Integer = 1 To pres.Slides.Count
                            pres.Slides(1).Delete()
                        Next
                        Thread.Sleep(100)
                        ' Saving gives the presentation a file, so Close does not ask to save, and
                        ' the enitmp_ name makes DeleteComplete leave it in place.
                        pres.SaveAs(Path.Combine(pathNewFile, ("enitmp_" & randomNumber(pres).ToString & ".pptx")), Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
                        pres.Close()
                    End If
                Next
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseNewFilesCreated")
                Throw
            Catch ex As Exception
                'Message d'erreur anormale
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail créés dans le point", ex)
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())
                appException.ErrorNumber = enuExceptionNumber.TestComplete_closenewfilescreated_error
                Tracehelp.FinTrace("TestComplete", "CloseNewFilesCreated")
                Throw appException
            End Try
        End Sub

        ''' <summary>
        ''' Closes every presentation whose name without extension equals nameFile without
        ''' extension, ignoring case; "Report.pptx" closes "report.ppt" as well as "REPORT".
        ''' </summary>
        Friend Shared Sub CloseAllFilesWithName(ByVal nameFile As String)
            Dim nameFileWanted As String = String.Empty
            Dim commonTools As Tools.Common = New Tools.Common()
            Dim index As Integer = -1
            Tracehelp.DebutTrace("TestComplete", "CloseAllFilesWithName")
            Try
                ' Only the last dot starts the extension, so "a.b.pptx" is compared as "a.b".
                If nameFile.IndexOf(".") = -1 Then
                    nameFileWanted = nameFile
                Else
                    nameFileWanted = commonTools.safeSubstring(nameFile, 0, nameFile.LastIndexOf("."))
                End If
                For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                    index = ApplicationManager.Application.Presentations(i).Name.LastIndexOf(".")
                    If index = -1 Then
                        If ApplicationManager.Application.Presentations(i).Name.ToLower = nameFileWanted.ToLower Then
                            ApplicationManager.Application.Presentations(i).Close()
                        End If
                    Else
                        If commonTools.safeSubstring(ApplicationManager.Application.Presentations(i).Name, 0, index).ToLower = nameFileWanted.ToLower Then
                            ApplicationManager.Application.Presentations(i).Close()
                        End If
                    End If
                Next
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseAllFilesWithName")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseAllFilesWithName du TestComplete", ex)
                Tracehelp.FinTrace("TestComplete", "CloseAllFilesWithName")
                ' No error code is set here and nothing is rethrown, so the caller carries on
                ' after a failure.
                Trace.TraceWarning("Error : " & appException.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' Quits PowerPoint only if CommonTasks closed a hidden presentation since the last quit,
        ''' then clears the flag so a repeated call does nothing.
        ''' </summary>
        Friend Shared Sub QuitAppForHiddenPresentation()
            If TestComplete.isReleased Then
                ApplicationManager.QuitApplication()
                TestComplete.isReleased = False
            End If
        End Sub
        ''' <summary>
        ''' Draws numbers from 0 to 999 until enitmp_&lt;n&gt;.pptx does not exist in the
        ''' presentation's folder, and returns the first free number.
        ''' </summary>
        Friend Shared Function randomNumber(ByVal presentation As Presentation) As Integer
            Dim found As Boolean = False
            Dim generator As Random
            Dim randomInt As Integer
            While found = False
                generator = New Random
                randomInt = generator.Next(1000)
                If Not File.Exists(Path.Combine(presentation.Path, ("enitmp_" & randomInt.ToString & ".pptx"))) Then
                    found = True
                    Return randomInt
                End If
            End While
        End Function

        '////////////// FONCTION POUR NE PLUS AFFICHER LE MESSAGE DE PERSONNEL ET CONFIDENTIALITÉ
        Friend Shared Function WarningDeleteSignatures(ByVal isVisible As Boolean) As Boolean
            Dim keyOffice As Microsoft.Win32.RegistryKey = Nothing
            ' Becomes True when the key or the value had to be created or the stored value
            ' differed; CloseWorkingFile relies on this to decide whether to set the prompt back
            ' afterwards.
            Dim hasBeenChanged As Boolean = False
            Tracehelp.DebutTrace("TestComplete", "WarningDeleteSignatures")
            keyOffice = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Common\Signatures", True)

            If keyOffice Is Nothing Then
                hasBeenChanged = True
                ' The key is opened again for writing after creation, so the code below has a
                ' writable handle in both branches.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\15.0\Common\Signatures")
                keyOffice = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Common\Signatures", True)
            End If

            Dim valueReg As Integer
            If isVisible Then
                valueReg = 0
            Else
                valueReg = 2
            End If

            If keyOffice.GetValue("SignatureUISettings") Is Nothing Then
                hasBeenChanged = True
                keyOffice.SetValue("SignatureUISettings", valueReg, Microsoft.Win32.RegistryValueKind.DWord)
            Else
                ' The value is rewritten even when it is already equal; the comparison only
                ' decides the return value.
                If CInt(keyOffice.GetValue("SignatureUISettings").ToString()) <> valueReg Then
                    hasBeenChanged = True
                End If
                keyOffice.SetValue("SignatureUISettings", valueReg, Microsoft.Win32.RegistryValueKind.DWord)
            End If
            keyOffice.Close()
            Tracehelp.FinTrace("TestComplete", "WarningDeleteSignatures")
            Return hasBeenChanged
        End Function

#End Region

#Region "Fermer toutes les fenêtres de l'explorer portant sur l'exercice"

        ''' <summary>
        ''' Goes through the shell windows, keeps those whose host executable is named explorer, and
        ''' closes each one whose decoded location contains the exercise folder name, ignoring case.
        ''' </summary>
        Friend Shared Sub CloseExplorerWindow(ByVal resources As V1.ResourceManager)
            Tracehelp.DebutTrace("TestComplete", "CloseExplorerWindow")
            Try
                Dim shellWnds As SHDocVw.ShellWindows = New SHDocVw.ShellWindowsClass()
                For Each currIExplorerWnd As SHDocVw.InternetExplorer In shellWnds
                    If Path.GetFileNameWithoutExtension(currIExplorerWnd.FullName()).ToLower() = "explorer" Then
                        If Web.HttpUtility.UrlDecode(currIExplorerWnd.LocationURL(), Encoding.Default).ToLower().Contains(resources.GetBaseStringValue("JalralorExercise_Folder").ToLower()) Then
                            currIExplorerWnd.Quit()
                        End If
                    End If
                Next
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace("TestComplete", "CloseExplorerWindow")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseExplorerWindow du TestComplete", ex)
                appException.ErrorNumber = enuExceptionNumber.TestComplete_closeexplorerwindow_error
                Tracehelp.FinTrace("TestComplete", "CloseExplorerWindow")
                ' The failure is only logged as a warning and not rethrown, so the caller goes on
                ' even if a window could not be closed.
                Trace.TraceWarning("Error : " & appException.ToString())
            End Try
        End Sub

#End Region

    End Class
End Namespace
