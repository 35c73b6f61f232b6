' Closes Excel workbooks, restores the user's Excel and registry settings, checks whether Excel is
' still usable and empties working folders. Everything runs against the shared Excel instance held
' by ApplicationManager.Application, and workbooks are matched by name through strings read from
' the caller's ResourceManager. Methods returning AssignedUnit.ReadyState tell the caller to
' continue (Ok), to show the prepared MessageBoxContent and wait for the user
' (ShowDialogAndWaitForManualAction), or to stop (None). Every method opens with
' TraceHelp.DebutTrace and calls TraceHelp.FinTrace on each exit path. WindowsApplicationException
' is rethrown as is, while other exceptions are wrapped with a method-specific error number and
' logged.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Namespace My.Component

''' <summary>
''' Every member is Shared and the class keeps no state of its own, so calls can come in any order;
''' the shared state is whatever ApplicationManager holds.
''' </summary>
Friend NotInheritable Class TestComplete

#Region " Enumerations "

    ''' <summary>
    ''' Each value is the ErrorNumber given to the WindowsApplicationException that wraps an
    ''' unexpected error in the method of the same name, so a logged number points to one method.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        TestComplete_RestoreUserParameters_Error = 12370591
        TestComplete_CloseWorkingFile_Error = 12370592
        TestComplete_CloseWorkingFile101_Error = 12361295 'Ajout du 20/02/07
        TestComplete_CloseNewFiles_Error = 12370593
        TestComplete_CloseNewFiles101_Error = 12361296 'Ajout du 20/02/07
        TestComplete_CloseOtherFiles_Error = 12370594
        TestComplete_CommonTasks_Error = 12370595
        TestComplete_CloseAllFilesInJalralorFolders_Error = 12370596
        TestComplete_CloseAllFilesWithName_Error = 12370597

    End Enum

    ''' <summary>
    ''' Nombre de fichiers de travail à fermer (CloseWorkingFile) : Disregard ferme le seul
    ''' fichier de l'exercice, sans tenir compte des autres classeurs ouverts.
    ''' </summary>
    Friend Enum Action As Integer
        Disregard = 1
    End Enum

#End Region

#Region " Functions "

    ''' <summary>
    ''' Puts back the default file path, the tooltip registry setting and the comment indicator from
    ''' the saved userParameters, then resets the thread culture to the culture ApplicationManager
    ''' recorded.
    ''' </summary>
    Friend Shared Sub RestoreUserParameters(ByVal userParameters As UserParameters)

        ' #### CODE DE LA FONCTION ####

        Dim regKey As RegistryKey = Nothing

        TraceHelp.DebutTrace("TestComplete", "RestoreUserParameters")

        Try

            ' When userParameters is Nothing, the Excel and registry settings are left alone, but
            ' the culture reset after this block still runs.
            If userParameters Is Nothing = False Then
                ApplicationManager.Application.DefaultFilePath = userParameters.InitialDefaultFilePath
                'Register ScreenTipScheme Key
                If ApplicationManager.currentUserRegkey.DisplayToolTips Is Nothing = False Then
                    'Open The Registry Key
                    regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                    'Write ScreenTipScheme Key
                    If regKey Is Nothing = False Then
                        ' The value is only overwritten when it already exists under the key, so a
                        ' missing ScreenTipScheme entry is never created here.
                        If regKey.GetValue("ScreenTipScheme") Is Nothing = False Then
                            ' The stored DisplayToolTips value is written back as a DWord, the
                            ' registry type this entry is given here.
                            regKey.SetValue("ScreenTipScheme", ApplicationManager.currentUserRegkey.DisplayToolTips, RegistryValueKind.DWord)
                        End If
                        'Close the key
                        regKey.Close()
                    End If
                End If
                'Register comment status
                ApplicationManager.Application.DisplayCommentIndicator = userParameters.CommentStatus
            End If
            'Restore initial culture
            System.Threading.Thread.CurrentThread.CurrentCulture = ApplicationManager.InitialCultureInfo

            '## POINT_ARRET ##

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")
            ' A bare Throw passes the already wrapped exception up with its own error number and
            ' stack unchanged, so it is not wrapped twice.
            Throw

        Catch caught As Exception

            ' Any other failure, including registry access errors, is wrapped so callers only need
            ' to catch WindowsApplicationException.
            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction RestoreUserParameters du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_RestoreUserParameters_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")
            Throw exception

        Finally

            regKey = Nothing

        End Try

        TraceHelp.FinTrace("TestComplete", "RestoreUserParameters")

    End Sub
    ''' <summary>
    ''' Closes each open workbook whose name matches one of the resource strings
    ''' File_DestinationName_1 to File_DestinationName_countFile, saving it first when saveDoc is
    ''' True.
    ''' </summary>
    Friend Shared Sub CloseWorkingFile(ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal countFile As Integer = 1, Optional ByVal saveDoc As Boolean = True)

        ' #### CODE DE LA FONCTION ####

        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")

        Try

            ' For example, countFile = 2 looks up File_DestinationName_1 and
            ' File_DestinationName_2 and scans all open workbooks for each. A countFile of 0 or
            ' less runs no pass, so nothing is closed.
            For i As Integer = 1 To countFile
                For Each wbk In ApplicationManager.Application.Workbooks
                    'Close working files
                    If wbk.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                        ' The save has to happen here because the Close call below discards
                        ' changes; with saveDoc False any unsaved edits are lost.
                        If saveDoc Then wbk.Save()
                        'Utilisation de la méthode Close(SaveChanges) car la méthode Close() 
                        'pose des éventuels problèmes lorsqu'il s'agit de fermer un nouveau document
                        wbk.Close(False)
                    End If
                Next 'wbk
            Next 'i

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseWorkingFile du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
            Throw exception

        Finally

            wbk = Nothing

        End Try

        TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")

    End Sub
    ''' <summary>
    ''' Does the same matching as CloseWorkingFile, but saves and closes through Excel's own ribbon
    ''' commands instead of the Workbook methods, and it always saves.
    ''' </summary>
    Friend Shared Sub CloseWorkingFile101(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal countFile As Integer)

        ' #### CODE DE LA FONCTION ####

        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile101")

        Try

            For i As Integer = 1 To countFile
                For Each wbk In ApplicationManager.Application.Workbooks
                    'Close working files
                    If wbk.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                        ' ExecuteMso runs a ribbon command on the active workbook, so the matched
                        ' workbook has to be activated first or FileSave and FileClose would act
                        ' on another one.
                        CType(wbk, _Workbook).Activate()
                        ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                        ApplicationManager.Application.CommandBars.ExecuteMso("FileClose")
                    End If
                Next 'wbk
            Next 'i

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile101")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseWorkingFile101 du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile101_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile101")
            Throw exception

        Finally

            wbk = Nothing

        End Try

        TraceHelp.FinTrace("TestComplete", "CloseWorkingFile101")

    End Sub
    ''' <summary>
    ''' Closes every workbook that has never been saved to disk (empty Path) and has no pending
    ''' changes (Saved True), leaving workbooks opened from a file in place.
    ''' </summary>
    Friend Shared Sub CloseNewFiles()

        ' #### CODE DE LA FONCTION ####

        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")

        Try

            ' Walks the 1-based Workbooks collection from the end. With three workbooks, closing
            ' number 3 does not shift numbers 1 and 2, whereas a forward walk would skip the
            ' workbook that moves into a closed slot.
            For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                wbk = ApplicationManager.Application.Workbooks(i)
                'Do Not Close Template File (Path not empty)                   
                If wbk.Path = String.Empty And wbk.Saved = True Then
                    'Utilisation de la méthode Close(SaveChanges) car la méthode Close() 
                    'pose des éventuels problèmes lorsqu'il s'agit de fermer un nouveau document
                    wbk.Close(False)
                End If
            Next 'i

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseNewFiles du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
            Throw exception

        Finally

            wbk = Nothing

        End Try

        TraceHelp.FinTrace("TestComplete", "CloseNewFiles")

    End Sub
    ''' <summary>
    ''' Selects the same workbooks as CloseNewFiles, but closes each one through the FileClose
    ''' ribbon command.
    ''' </summary>
    Friend Shared Sub CloseNewFiles101()

        ' #### CODE DE LA FONCTION ####

        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseNewFiles101")

        Try

            For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                wbk = ApplicationManager.Application.Workbooks(i)
                'Do Not Close Template File (Path not empty)                   
                If wbk.Path = String.Empty And wbk.Saved = True Then
                    ' Activation comes first because FileClose acts on the active workbook only.
                    CType(wbk, _Workbook).Activate()
                    ApplicationManager.Application.CommandBars.ExecuteMso("FileClose")
                End If
            Next 'i

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseNewFiles101")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseNewFiles101 du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles101_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles101")
            Throw exception

        Finally

            wbk = Nothing

        End Try

        TraceHelp.FinTrace("TestComplete", "CloseNewFiles101")

    End Sub
    ''' <summary>
    ''' Reports whether any workbook is still open in Excel. It returns Ok only when the Workbooks
    ''' collection is empty.
    ''' </summary>
    Friend Shared Function CloseOtherFiles(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

        ' #### CODE DE LA FONCTION ####

        Dim messageBoxContent As New MessageBoxContent
        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")

        Try

            ' The loop never gets past its first pass: one open workbook is enough to return the
            ' General_Message_AO warning, and the caller then waits for the user to close the
            ' files.
            For Each wbk In ApplicationManager.Application.Workbooks

                With messageBoxContent
                    .Message = resources.GetStringValue("General_Message_AO")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

            Next 'wbk

            TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            '## POINT_ARRET ##

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseOtherFiles du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
            Throw exception

        Finally

            wbk = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Asks ApplicationManager.IsApplicationAlive for Excel's state and turns it into a ReadyState
    ''' for the caller.
    ''' </summary>
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

        ' #### CODE DE LA FONCTION ####

        Dim messageBoxContent As MessageBoxContent = Nothing
        Dim applicationState As ApplicationManager.ApplicationSate

        TraceHelp.DebutTrace("TestComplete", "CommonTasks")

        Try

            'Verify the state of the application
            applicationState = ApplicationManager.IsApplicationAlive()

            ' The Ok case has no body, so it leaves the Select and reaches the final Return of Ok.
            ' Every other case returns from inside the Select.
            Select Case applicationState

                Case ApplicationManager.ApplicationSate.Ok

                ' A busy Excel yields the General_Message_AL warning so the user can finish what
                ' Excel is doing before retrying.
                Case ApplicationManager.ApplicationSate.IsBusy


                    messageBoxContent = New MessageBoxContent
                    With messageBoxContent
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

                Case ApplicationManager.ApplicationSate.NotVisible
                    ' An Excel that is not visible is released, given 500 ms to end, and the
                    ' thread culture is put back before returning None.
                    ApplicationManager.Dispose()

                    'Waiting Process End
                    System.Threading.Thread.Sleep(500)

                    'Restore initial culture
                    System.Threading.Thread.CurrentThread.CurrentCulture = ApplicationManager.InitialCultureInfo

                    TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)

                ' Any state not listed above also returns None, so the caller stops as it does for
                ' a hidden Excel.
                Case Else


                    TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)

            End Select

            TraceHelp.FinTrace("TestComplete", "CommonTasks", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CommonTasks")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CommonTasks du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CommonTasks")
            Throw exception

        End Try

    End Function
    ''' <summary>
    ''' Empties the working-file folder and the template folder and asks for manual action if either
    ''' one cannot be emptied.
    ''' </summary>
    Friend Shared Function CloseAllFilesInJalralorFolders(ByVal pathWorkingfile As String, ByVal pathTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

        ' #### CODE DE LA FONCTION ####

        Dim messageBoxContent As New MessageBoxContent
        Dim wbk As Workbook = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")

        ' Or does not short-circuit, so DeleteComplete runs on both paths even when the first one
        ' fails. Switching to OrElse would skip emptying the template folder in that case.
        Try

            'Try To delete file
            If (DeleteComplete(pathWorkingfile) = False) Or (DeleteComplete(pathTemplateFile) = False) Then

                With messageBoxContent
                    .Message = resources.GetStringValue("General_Message_AO")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

            End If

            TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Throw

        Catch caught As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseAllFilesInJalralorFolders du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Throw exception

        End Try

    End Function
    ''' <summary>
    ''' Turns the result of FileSystem.EmptyTheFolder into True or False. This method never throws;
    ''' any exception becomes False after a warning trace.
    ''' </summary>
    Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean

        ' #### CODE DE LA FONCTION ####

        TraceHelp.DebutTrace("TestComplete", "DeleteComplete")

        Try

            ' EmptyTheFolder is called with the path as given; what happens for a missing folder
            ' depends on that helper.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)

        Catch caught As Exception

            Trace.TraceWarning("Error EmptyTheFolder")
            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
            Return False

        End Try

        TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
        Return True

    End Function
    ''' <summary>
    ''' Closes without saving every open workbook whose name, without its extension, matches
    ''' nameFile without its extension, ignoring case.
    ''' </summary>
    Friend Shared Sub CloseAllFilesWithName(ByVal nameFile As String)

        ' #### CODE DE LA FONCTION ####
        Dim fileName As String = String.Empty
        Dim tools As Tools.Common = New Tools.Common            'Instance of tools class
        ' The index holds the position of the last dot in the current workbook name, or -1 when
        ' the name has none.
        Dim index As Integer = -1               'Fin du nom

        TraceHelp.DebutTrace("TestComplete", "CloseAllFilesWithName")

        Try

            ' Récupération du nom du workbook, et suppression de l'extension
            If nameFile.IndexOf(".") = -1 Then
                fileName = nameFile
            Else
                fileName = tools.safeSubstring(nameFile, 0, nameFile.LastIndexOf("."))
            End If

            ' The walk runs backwards so that closing a workbook does not shift the indexes still
            ' to be visited.
            For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1

                ' Only the text after the last dot is treated as the extension. For example, the
                ' workbook "report.v2.xlsm" is compared as "report.v2", so it matches nameFile
                ' "Report.v2.xlsx".
                index = ApplicationManager.Application.Workbooks(i).Name.LastIndexOf(".")

                'Si pas d'extension : comparaison du nom
                If index = -1 Then
                    If ApplicationManager.Application.Workbooks(i).Name.ToLower = fileName.ToLower Then
                        ApplicationManager.Application.Workbooks(i).Close(False)
                    End If
                'Si extension : comparaison du nom sans l'extension
                Else
                    ' With a dot at index 9, safeSubstring is passed 0 and 9 to keep the name
                    ' without its extension before the case-insensitive comparison.
                    If tools.safeSubstring(ApplicationManager.Application.Workbooks(i).Name, 0, index).ToLower = fileName.ToLower Then
                        ApplicationManager.Application.Workbooks(i).Close(False)
                    End If
                End If

            Next 'i

        Catch caught As WindowsApplicationException

            TraceHelp.FinTrace("TestComplete", "CloseAllFilesWithName")
            Throw

        Catch caught As Exception

            ' Here the wrapped exception is only traced as a warning and the method returns
            ' normally, so callers see no exception for errors of this kind.
            Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction CloseAllFilesWithName du TestComplete", caught)
            exception.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesWithName_Error
            TraceHelp.FinTrace("TestComplete", "CloseAllFilesWithName")
            Trace.TraceWarning("Error : " & exception.ToString())

        End Try

    End Sub

#End Region

End Class

End Namespace
