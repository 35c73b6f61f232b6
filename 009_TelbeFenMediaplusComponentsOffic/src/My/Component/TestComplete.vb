' Prepares Word before an exercise and puts it back afterwards, always working on the shared Word
' instance held by ApplicationManager. The Restore methods copy settings from a UserParameters
' object back into Word and into the HKCU Office registry; the window and document values are the
' ones Init.SaveParamDocument read earlier. The Close methods shut the exercise's working
' documents or Word's untouched blank documents, or empty the exercise folders on disk. Gate
' methods such as CommonTasks, CloseOtherFiles and CloseAllFilesInJalralorFolders return a
' ReadyState. It is the parameterless one when the caller may go on, or one carrying a
' MessageBoxContent built from resource strings when the user must act first.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Namespace My.Component
    ''' <summary>
    ''' Shared steps run around an exercise. Each method traces its start and end with TraceHelp. A
    ''' WindowsApplicationException from a nested call is rethrown unchanged, so its own ErrorNumber
    ''' survives. Any other exception is wrapped with this method's number from enuExceptionNumber.
    ''' </summary>
    Friend NotInheritable Class TestComplete

#Region "Enumerations"

        ''' <summary>
        ''' Each value becomes the ErrorNumber of the wrapper thrown by the method of the same name.
        ''' The values all differ, so a number in a log points to a single step.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Erreur lors du RestoreUserParameters du TestComplete
            ''' </summary>
            TestComplete_RestoreUserParameters_Error = &H4711F50

            ''' <summary>
            ''' Erreur lors du RestoreParamDocument du TestComplete
            ''' </summary>
            TestComplete_RestoreParamDocument_Error = &H4711F51

            ''' <summary>
            ''' Erreur lors du CloseWorkingFile du TestComplete
            ''' </summary>
            TestComplete_CloseWorkingFile_Error = &H4711F52

            ''' <summary>
            ''' Erreur lors du CloseOtherFiles du TestComplete
            ''' </summary>
            TestComplete_CloseOtherFiles_Error = &H4711F53

            ''' <summary>
            ''' Erreur lors du CommonTasks du TestComplete
            ''' </summary>
            TestComplete_CommonTasks_Error = &H4711F54

            ''' <summary>
            ''' Erreur lors du CloseNewFiles du TestComplete
            ''' </summary>
            TestComplete_CloseNewFiles_Error = &H4711F55

            ''' <summary>
            ''' Erreur lors du CloseAllFilesInJalralorFolders du TestComplete
            ''' </summary>
            TestComplete_CloseAllFilesInJalralorFolders_Error = &H4711F56

            ''' <summary>
            ''' Erreur lors de la finalisation du testcomplete d'une question
            ''' </summary>
            TestComplete_FinalTasks_Error = &H4711F59
        End Enum
#End Region

#Region "Methods"

#Region "Internal"
        ''' <summary>
        ''' Writes back application-level settings: the default documents folder, user address,
        ''' mailing label name and markup warning through Word, and the ScreenTip scheme and SQL
        ''' security check through the registry. Each Word property is set only when it differs from
        ''' the stored value, so settings that already match cause no write.
        ''' </summary>
        Friend Shared Sub RestoreUserParameters(ByVal userParameters As UserParameters)
            ' Reused for both registry keys opened below; each key is closed as soon as its value
            ' has been handled.
            Dim ioRegKey As Microsoft.Win32.RegistryKey = Nothing
            TraceHelp.DebutTrace("TestComplete", "RestoreParamApplication")
            Try
                'carage des paramètres Utilisateurs

                'Gestion de la mise à jour des paramètres d'Application
                If ApplicationManager.Application.Options.DefaultFilePath(Microsoft.Office.Interop.Word.WdDefaultFilePath.wdDocumentsPath).ToLower <> userParameters.InitialDefaultFilePath.ToLower Then
                    ' The test above ignores case, so a stored path that differs only in letter
                    ' case leaves Word's folder untouched.
                    ApplicationManager.Application.Options.DefaultFilePath(Microsoft.Office.Interop.Word.WdDefaultFilePath.wdDocumentsPath) = userParameters.InitialDefaultFilePath
                End If
                If ApplicationManager.Application.UserAddress <> userParameters.UserAddress Then
                    ApplicationManager.Application.UserAddress = userParameters.UserAddress
                End If
                'récupération de la clé sous HKCU Office
                If userParameters.DisplayToolTips IsNot Nothing Then
                    ' Opened writable; OpenSubKey returns Nothing when the key does not exist, and
                    ' the next test then skips the key.
                    ioRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                    If (ioRegKey IsNot Nothing) Then
                        ' The scheme is overwritten only when a value already exists, so no new
                        ' value is ever created. The value written comes from
                        ' ApplicationManager.currentUserRegkey, while the gate above tests
                        ' userParameters.DisplayToolTips.
                        If (ioRegKey.GetValue(("ScreenTipScheme")) IsNot Nothing) Then
                            ioRegKey.SetValue("ScreenTipScheme", ApplicationManager.currentUserRegkey.DisplayToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                        End If
                        ioRegKey.Close()
                    End If
                End If
                ' This key is opened whatever DisplayToolTips holds, so the SQL security check is
                ' handled on every call.
                ioRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word\Options", True)
                If (ioRegKey IsNot Nothing) Then
                    ' As with the ScreenTip scheme, the value is changed only when it already
                    ' exists.
                    If (ioRegKey.GetValue(("SQLSecurityCheck")) IsNot Nothing) Then
                        ' A stored "-1" removes SQLSecurityCheck from the key; any other stored
                        ' string is written back as a DWORD.
                        If (userParameters.SqlSecurity = "-1") Then
                            ioRegKey.DeleteValue("SQLSecurityCheck")
                        Else
                            ioRegKey.SetValue("SQLSecurityCheck", userParameters.SqlSecurity, Microsoft.Win32.RegistryValueKind.DWord)
                        End If
                    End If
                    ioRegKey.Close()
                End If
                ' The mailing label name and the markup warning follow the same compare-then-set
                ' rule as the options above.
                If ApplicationManager.Application.MailingLabel.DefaultLabelName <> userParameters.MailingLabelDefaultLabelName Then
                    ApplicationManager.Application.MailingLabel.DefaultLabelName = userParameters.MailingLabelDefaultLabelName
                End If

                If ApplicationManager.Application.Options.WarnBeforeSavingPrintingSendingMarkup <> userParameters.WarnBeforeSavingPrintingSendingMarkup Then
                    ApplicationManager.Application.Options.WarnBeforeSavingPrintingSendingMarkup = userParameters.WarnBeforeSavingPrintingSendingMarkup
                End If

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                ' FinTrace runs before every exit, normal or by exception, so each DebutTrace
                ' entry gets a matching end entry.
                TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")
                Throw

            Catch ex As Exception
                ' The original exception is kept as InnerException, and its full text, through
                ' ToString, reaches the trace log before the wrapper is thrown.
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreUserParameters_Error
                TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")
                Throw oEx
            End Try

            TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")

        End Sub

        ''' <summary>
        ''' Writes back what Init.SaveParamDocument read (ScreenTips, picture placeholders, spelling
        ''' and grammar marks, envelope size, mail merge type), plus the user name and initials.
        ''' Window settings need an open window and document settings need an open document, so each
        ''' group is guarded by a count, as when the values were saved.
        ''' </summary>
        Friend Shared Sub RestoreParamDocument(ByVal userParameters As UserParameters)
            Dim oTmpDoc As Microsoft.Office.Interop.Word.Document
            Dim view As Microsoft.Office.Interop.Word.WdViewType
            TraceHelp.DebutTrace("TestComplete", "RestoreParamDocument")
            Try
                'Carage des paramètres utilisateurs lié au document

                If ApplicationManager.Application.Windows.Count > 0 Then
                    ' The current view type is kept so it can be put back at the end of this
                    ' block, after the temporary switch below.
                    view = ApplicationManager.Application.ActiveWindow.View.Type
                    ' Reading view is changed to print view so the window settings below are
                    ' applied in print view. The saved type is restored afterwards, so the user
                    ' ends in the view they started in.
                    If ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView Then
                        ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                    End If
                    ' Nothing or empty initials leave Word's value unchanged rather than clearing
                    ' it; the user name below follows the same rule.
                    If userParameters.UserInitials IsNot Nothing AndAlso
                        userParameters.UserInitials <> String.Empty Then
                        If ApplicationManager.Application.UserInitials <> userParameters.UserInitials Then
                            ApplicationManager.Application.UserInitials = userParameters.UserInitials
                        End If
                    End If
                    If userParameters.UserName IsNot Nothing AndAlso
                        userParameters.UserName <> String.Empty Then
                        If ApplicationManager.Application.UserName <> userParameters.UserName Then
                            ApplicationManager.Application.UserName = userParameters.UserName
                        End If
                    End If

                    ' ScreenTips and placeholders are left alone while print preview or the
                    ' magnifier is on.
                    If Not ApplicationManager.Application.PrintPreview And Not ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                        If ApplicationManager.Application.ActiveWindow.DisplayScreenTips <> userParameters.DisplayScreenTips Then
                            ApplicationManager.Application.ActiveWindow.DisplayScreenTips = userParameters.DisplayScreenTips
                        End If
                        If ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders <> userParameters.ShowPicturePlaceHolder Then
                            ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = userParameters.ShowPicturePlaceHolder
                        End If
                    End If
                    ApplicationManager.Application.ActiveWindow.View.Type = view
                End If

                If ApplicationManager.Application.Documents.Count > 0 Then
                    If ApplicationManager.Application.ActiveDocument.ShowSpellingErrors <> userParameters.ShowSpelling Then
                        ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = userParameters.ShowSpelling
                    End If
                    If ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors <> userParameters.ShowGrammatical Then
                        ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = userParameters.ShowGrammatical
                    End If
                    ' An empty envelope size is not written, so Word keeps its current default
                    ' size.
                    If userParameters.DefaultEnvelopeSize <> "" Then
                        If ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize <> userParameters.DefaultEnvelopeSize Then
                            ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize = userParameters.DefaultEnvelopeSize
                        End If
                    End If
                    ' MailMergeMainDocumentType went through CInt when Init.SaveParamDocument
                    ' stored it, and it is compared here with Word's enum value.
                    If ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType <> userParameters.MailMergeMainDocumentType Then
                        ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = userParameters.MailMergeMainDocumentType
                    End If
                End If
                ' With no document open, the block above skipped the document settings. A hidden
                ' blank document is therefore added and activated so that ActiveWindow exists for
                ' the placeholder setting. It is then closed without saving, which leaves the
                ' document count at zero again.
                If ApplicationManager.Application.Documents.Count = 0 Then
                    oTmpDoc = ApplicationManager.Application.Documents.Add(Visible:=False)
                    oTmpDoc.Activate()
                    If ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders <> userParameters.ShowPicturePlaceHolder Then
                        ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = userParameters.ShowPicturePlaceHolder
                    End If
                    oTmpDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                End If
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au document", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamDocument_Error
                TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")
                Throw oEx
            End Try

            TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")

        End Sub

#Region "CloseWorkingFile"

        ''' <summary>
        ''' Closes without saving each open document whose name matches one of the resource strings
        ''' File_DestinationName_1 to File_DestinationName_N, where N is iNbFile. Example: iNbFile =
        ''' 2 looks up File_DestinationName_1 and File_DestinationName_2 and scans all open
        ''' documents once for each key, comparing names without regard to case.
        ''' </summary>
        Friend Shared Sub CloseWorkingFile(ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal iNbFile As Integer = 1)
            ' Declared outside the loops so the Finally block can drop the reference on every
            ' exit.
            Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
            TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")
            Try
                For i As Integer = 1 To iNbFile
                    For Each oDoc In ApplicationManager.Application.Documents
                        ' Document.Name is the file name without its folder, so a document with a
                        ' matching name in any folder is closed.
                        If oDoc.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                            'Fermeture et sauvegarde automatique du fichier de travail
                            Try
                                ' When the active window's magnifier is on, the ribbon command
                                ' PrintPreviewClose leaves print preview before the close. Any
                                ' error in this step is ignored so the close still happens.
                                If ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                                    ApplicationManager.Application.ActiveDocument.CommandBars.ExecuteMso("PrintPreviewClose")
                                End If
                            Catch ex As Exception 'déclenchée si le mode de visualisation éclatée n'est pas actif dans ce cas poursuivre 
                            End Try
                            ' False is the SaveChanges argument, so any edits in the working file
                            ' are discarded.
                            oDoc.Close(False)
                        End If
                    Next
                Next

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw oEx
            Finally
                oDoc = Nothing
            End Try

            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")

        End Sub
#End Region

#Region "CloseNewFiles"

        ''' <summary>
        ''' Ferme sans enregistrer les nouveaux documents jamais enregistrés (chemin vide) et non
        ''' modifiés, ceux que Word ouvre de lui-même, pour qu'aucune demande d'enregistrement n'apparaisse.
        ''' </summary>
        Friend Shared Sub CloseNewFiles()
            TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")
            Try
                For Each oDoc As Microsoft.Office.Interop.Word.Document In ApplicationManager.Application.Documents
                    ' A blank document that has been typed into has Saved False and stays open, so
                    ' no typed work is thrown away.
                    If oDoc.Path = String.Empty And oDoc.Saved = True Then
                        oDoc.Close(False)
                    End If
                Next

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux documents", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw oEx
            End Try

            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
        End Sub
#End Region

#Region "CloseOtherFiles"

        ''' <summary>
        ''' Reports whether Word has any document open and closes nothing itself. The loop body
        ''' returns on its first pass, so a single open document is enough to return
        ''' ShowDialogAndWaitForManualAction with the General_Message_AO warning. An empty Documents
        ''' collection skips the loop and reaches the Ok return.
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            Dim oDoc As Microsoft.Office.Interop.Word.Document
            Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")
            Try
                'Vérification si des fichiers utilisateurs sont ouvert dans Word
                For Each oDoc In ApplicationManager.Application.Documents

                    oContent.Message = resources.GetStringValue("General_Message_AO")
                    oContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    oContent.Buttons = MessageBoxButtons.OK
                    oContent.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
                Next
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                ' This parameterless ReadyState is what the trace above labels Ok.
                Return New ReadyState()

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw oEx
            Finally
            End Try

        End Function

#End Region

#Region "CommonTasks"

        ''' <summary>
        ''' Maps ApplicationManager.IsApplicationAlive to a ReadyState. IsBusy yields a warning
        ''' dialog state built from General_Message_AL, Ok passes through as Ok, and every other
        ''' state yields None. No other Word state is read.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager _
                                           , Optional ByVal is101AU As Boolean = False) As ReadyState
            Dim oContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
            Dim oDialog = New DialogBox()
            TraceHelp.DebutTrace("TestComplete", "CommonTasks")
            Try

                Select Case (ApplicationManager.IsApplicationAlive)

                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        'L'unité n'est pas valide portant sur une exercice mais sur la procédure d'installation de l'outil
                        oContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                        oContent.Message = resources.GetStringValue("General_Message_AL")
                        oContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        oContent.Buttons = MessageBoxButtons.OK
                        oContent.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)

                    Case ApplicationManager.EnuApplicationSate.Ok
                        Trace.TraceInformation("Retour : OK")
                        TraceHelp.FinTrace("TestComplete", "CommonTasks")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    ' Returning None rather than Ok lets the caller tell an unexpected application
                    ' state apart from a ready one.
                    Case Else
                        'Ne devrait jamais passer ici
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                End Select

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw oEx
            Finally
            End Try

        End Function
#End Region

#Region "CloseAllFilesInJalralorFolders"

        ''' <summary>
        ''' Empties the working-file and template folders on disk through DeleteComplete. Or
        ''' evaluates both calls, so the template folder is cleared even when the working folder
        ''' fails. If either call reports a file it could not delete, the General_Message_AP warning
        ''' state is returned; otherwise the parameterless ReadyState is returned.
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Try

                'Suppression de tous les fichiers utilisateurs des dossiers JALRALOR
                If Not DeleteComplete(sPathWorkingfile) Or Not DeleteComplete(sPathTemplateFile) Then
                    oContent.Message = resources.GetStringValue("General_Message_AP")
                    oContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    oContent.Buttons = MessageBoxButtons.OK
                    oContent.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
                End If

                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New ReadyState()

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                Trace.TraceError("Error : " & oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw oEx
            End Try
        End Function

        ''' <summary>
        ''' Deletes each file under pathFile and all of its subfolders, but leaves the folders
        ''' themselves. A folder that does not exist counts as success and gives True.
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal pathFile As String) As Boolean
            TraceHelp.DebutTrace("TestComplete", "DeleteComplete")
            If System.IO.Directory.Exists(pathFile) Then
                Dim currentFiles() As String = System.IO.Directory.GetFiles(pathFile, "*", System.IO.SearchOption.AllDirectories)
                For Each currentFile In currentFiles
                    ' The test ignores case and matches anywhere in the full path, so thumbs.db
                    ' files are skipped and can never make the method fail.
                    If Not currentFile.ToLower.Contains("thumbs.db") Then
                        Dim t = New System.IO.FileInfo(currentFile)
                        Try
                            t.Delete()
                        Catch ex As Exception
                            ' A failed delete is retried once after one second; the t.Exists test
                            ' skips the retry when the file is already gone.
                            System.Threading.Thread.Sleep(1000)
                            Try
                                If t.Exists Then
                                    t.Delete()
                                End If
                            Catch ex2 As Exception
                                TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                                ' The first file that still cannot be deleted ends the scan, so
                                ' any later files stay in place and the caller only learns False.
                                Return False
                            End Try
                        End Try
                    End If
                Next
            End If

            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function

#End Region

#Region "FinalTasks"

        ''' <summary>
        ''' Does no work besides tracing and returns the parameterless ReadyState, the same result
        ''' that CloseOtherFiles traces as Ok.
        ''' </summary>
        Friend Shared Function FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As ReadyState
            TraceHelp.DebutTrace("TestComplete", "FinalTasks")
            Try

                TraceHelp.FinTrace("TestComplete", "FinalTasks", "Ok")
                Return New ReadyState()

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "FinalTasks")
                Throw

            Catch ex As Exception
                Dim oEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation du testcomplete de la question", ex)
                oEx.ErrorNumber = enuExceptionNumber.TestComplete_FinalTasks_Error
                Trace.TraceError("Error : " & oEx.ToString)
                TraceHelp.FinTrace("TestComplete", "FinalTasks")
                Throw oEx
            End Try

        End Function
#End Region
#End Region

#End Region

    End Class

End Namespace
