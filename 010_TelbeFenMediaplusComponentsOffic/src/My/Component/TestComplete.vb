' Static helpers that restore the Excel session and the user's environment around an exercise.
' They close workbooks by configured name, by unsaved-new state or by base name, empty two working
' folders, close Explorer windows on the exercise folder, and restore Excel options, a registry
' value and the thread culture. Some checks return an AssignedUnit.ReadyState with a
' MessageBoxContent instead of acting, so the caller can show the message and wait for the user.
' All Excel access goes through the shared ApplicationManager.Application, and most methods wrap
' unexpected exceptions in a WindowsApplicationException tagged with an enuExceptionNumber code.
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Threading
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Namespace My.Component
    ''' <summary>
    ''' Declared NotInheritable and holding only Shared members, so it is used without an instance
    ''' and keeps no state of its own; the state it reads and changes lives in ApplicationManager.
    ''' </summary>
    Friend NotInheritable Class TestComplete

#Region "Private enums"
        ''' <summary>
        ''' Codes copied into WindowsApplicationException.ErrorNumber when a method wraps an
        ''' unexpected exception. Each member is used by exactly one method, the one its doc comment
        ''' references. A new wrapping method therefore needs its own member rather than reusing
        ''' one.
        ''' </summary>
        Private Enum enuExceptionNumber

#Region "Erreurs RestoreUserParameters (0x64, 51, 6160 - 6179)"
            ''' <summary>
            ''' 0x64510161 - 64510161
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.RestoreUserParameters(AssignedUnits.Tools.UserParameters)"/></summary>
            TestComplete_RestoreUserParameters_Error = 64510161
#End Region

#Region "Erreurs CloseWorkingFile (0x64, 51, 6180 - 6199)"
            ''' <summary>
            ''' 0x64510162 - 64510162
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseWorkingFile(Client.Plugin.Base.V1.ResourceManager, Integer, Boolean)"/></summary>
            TestComplete_CloseWorkingFile_Error = 64510162
#End Region

#Region "Erreurs CloseWorkingFile101 (0x64, 51, 6200 - 6219)"
            ''' <summary>
            ''' 0x64510163 - 64510163
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseWorkingFile101(Client.Plugin.Base.V1.ResourceManager, Integer)"/></summary>
            TestComplete_CloseWorkingFile101_Error = 64510163
#End Region

#Region "Erreurs CloseNewFiles (0x64, 51, 6220 - 6229)"
            ''' <summary>
            ''' 0x64510165 - 64510165
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseNewFiles()"/></summary>
            TestComplete_CloseNewFiles_Error = 64510165
#End Region

#Region "Erreurs CloseNewFiles101 (0x64, 51, 6230 - 6239)"
            ''' <summary>
            ''' 0x64510168 - 64510168
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseNewFiles101()"/></summary>
            TestComplete_CloseNewFiles101_Error = 64510168
#End Region

#Region "Erreurs CloseOtherFiles (0x64, 51, 6240 - 6249)"
            ''' <summary>
            ''' 0x64510169 - 64510169
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseOtherFiles(Client.Plugin.Base.V1.ResourceManager)"/></summary>
            TestComplete_CloseOtherFiles_Error = 64510169
#End Region

#Region "Erreurs CommonTasks (0x64, 51, 6250 - 6269)"
            ''' <summary>
            ''' 0x64510170 - 64510170
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CommonTasks(Client.Plugin.Base.V1.ResourceManager)"/></summary>
            TestComplete_CommonTasks_Error = 64510170
#End Region

#Region "Erreurs CloseAllFilesInJalralorFolders (0x64, 51, 6270 - 6289)"
            ''' <summary>
            ''' 0x64510171 - 64510171
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseAllFilesInJalralorFolders(String, String, Client.Plugin.Base.V1.ResourceManager)"/></summary>
            TestComplete_CloseAllFilesInJalralorFolders_Error = 64510171
#End Region

#Region "Erreurs CloseAllFilesWithName (0x64, 51, 6290 - 6309)"
            ''' <summary>
            ''' 0x64510173 - 64510173
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseAllFilesWithName(String)"/></summary>
            TestComplete_CloseAllFilesWithName_Error = 64510173
#End Region

#Region "Erreurs CloseExplorerWindows"
            ''' <summary>
            ''' 0x64510978 - 64510978
            ''' <br></br> Include :
            ''' <br></br> <see cref="TestComplete.CloseExplorerWindow(Client.Plugin.Base.V1.ResourceManager)"/></summary>
            TestComplete_CloseExplorerWindow_Error = 64510978
#End Region

        End Enum
#End Region

#Region "RestoreUserParameters"
        ''' <summary>
        ''' Puts back the Excel default file path and comment-indicator setting from the saved
        ''' userParameters, may rewrite the Office screen-tip registry value, and then resets the
        ''' thread culture to ApplicationManager.InitialCultureInfo.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub RestoreUserParameters(ByVal userParameters As UserParameters)
            Const Functionname As String = "RestoreUserParameters"
            Const ClassName As String = "TestComplete"
            Dim regkey As RegistryKey = Nothing
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' When userParameters is Nothing, the Excel settings and registry are left
                ' untouched, but the culture reset below still runs.
                If Not userParameters Is Nothing Then
                    ApplicationManager.Application.DefaultFilePath = userParameters.InitialDefaultFilePath
                    ' userParameters.DisplayToolTips only decides whether the registry write
                    ' happens. The value actually written is
                    ' ApplicationManager.currentUserRegkey.DisplayToolTips.
                    If Not userParameters.DisplayToolTips Is Nothing Then
                        ' Opened writable; OpenSubKey returns Nothing when the key does not exist,
                        ' and then the registry step is skipped.
                        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars", True)
                        If Not regkey Is Nothing Then
                            ' Only an existing ScreenTipScheme value is overwritten, as a DWord;
                            ' if the value is absent, it is never created.
                            If regkey.GetValue("ScreenTipScheme") IsNot Nothing Then
                                regkey.SetValue("ScreenTipScheme", ApplicationManager.currentUserRegkey.DisplayToolTips, RegistryValueKind.DWord)
                            End If
                            regkey.Close()
                        End If
                    End If
                    ApplicationManager.Application.DisplayCommentIndicator = userParameters.CommentStatus
                End If
                ' Runs whether or not userParameters was supplied, so the thread always leaves
                ' this method with the initial culture when no exception occurs.
                System.Threading.Thread.CurrentThread.CurrentCulture = ApplicationManager.InitialCultureInfo
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                ' Any other exception is wrapped with the method and class names and tagged with
                ' this method's error number. It is also logged through Trace.TraceError before
                ' being thrown.
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_RestoreUserParameters_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
                regkey = Nothing
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname)
        End Sub
#End Region

#Region "CloseWorkingFile"
        ''' <summary>
        ''' For each index 1 to countFile, reads resource File_DestinationName_&lt;index&gt; and
        ''' closes every open workbook whose name matches it without regard to case. Each matching
        ''' workbook is saved first unless saveDoc is False.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseWorkingFile(ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal countFile As Integer = 1, _
                                           Optional ByVal saveDoc As Boolean = True)
            Const Functionname As String = "CloseWorkingFile"
            Const ClassName As String = "TestComplete"
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' With countFile = 2, the names compared are File_DestinationName_1 and
                ' File_DestinationName_2. A countFile of 0 or less makes the loop run zero times,
                ' so nothing is closed.
                For j As Integer = 1 To countFile
                    For Each workbook In ApplicationManager.Application.Workbooks
                        ' The resource lookup is repeated for every open workbook on every pass,
                        ' and both sides are lowered so "Result.xlsx" matches "result.XLSX".
                        If workbook.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & j)).ToLower Then
                            If saveDoc Then workbook.Save()
                            ' Close(False) never prompts. When saveDoc is False, unsaved changes
                            ' in the matching workbook are discarded.
                            workbook.Close(False)
                        End If
                    Next
                Next
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseWorkingFile_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
                workbook = Nothing
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname)
        End Sub
#End Region

#Region "CloseWorkingFile101"
        ''' <summary>
        ''' Same matching as CloseWorkingFile, but it saves and closes through Excel's own ribbon
        ''' commands instead of the object model, and it always saves.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseWorkingFile101(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal countFile As Integer)
            Const Functionname As String = "CloseWorkingFile101"
            Const ClassName As String = "TestComplete"
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                For j As Integer = 1 To countFile
                    For Each workbook As Microsoft.Office.Interop.Excel.Workbook In ApplicationManager.Application.Workbooks
                        If workbook.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & j)).ToLower Then
                            ' Casting to _Workbook selects the Activate method; the interop
                            ' Workbook type also exposes an Activate event with the same name.
                            CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Activate()
                            ' ExecuteMso acts on the active workbook, which is why the matching
                            ' workbook is activated first; FileSave must run before FileClose or
                            ' the close may prompt.
                            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                            ApplicationManager.Application.CommandBars.ExecuteMso("FileClose")
                        End If
                    Next
                Next
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseWorkingFile101_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname)
        End Sub
#End Region

#Region "CloseNewFiles"
        ''' <summary>
        ''' Closes workbooks that were never saved to disk (empty Path) and have no pending changes
        ''' (Saved = True). New workbooks the user has edited stay open.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseNewFiles()
            Const Functionname As String = "CloseNewFiles"
            Const ClassName As String = "TestComplete"
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' Iterates from the last index down because closing a workbook renumbers those
                ' after it. With three workbooks, closing number 3 leaves 2 and 1 still valid for
                ' the next steps.
                For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                    workbook = ApplicationManager.Application.Workbooks(i)
                    ' And evaluates both sides. A workbook with an empty path but unsaved edits
                    ' fails the Saved test and is skipped.
                    If workbook.Path = String.Empty And workbook.Saved = True Then
                        workbook.Close(False)
                    End If
                Next i
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseNewFiles_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
                workbook = Nothing
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname)
        End Sub
#End Region

#Region "CloseNewFiles101"
        ''' <summary>
        ''' Same selection as CloseNewFiles, but each workbook is closed through the FileClose
        ''' ribbon command rather than Workbook.Close.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseNewFiles101()
            Const Functionname As String = "CloseNewFiles101"
            Const ClassName As String = "TestComplete"
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                    workbook = ApplicationManager.Application.Workbooks(i)
                    If workbook.Path = String.Empty And workbook.Saved = True Then
                        ' The workbook must be active because ExecuteMso("FileClose") closes
                        ' whichever workbook is active; the cast picks the Activate method over
                        ' the Activate event.
                        CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Activate()
                        ApplicationManager.Application.CommandBars.ExecuteMso("FileClose")
                    End If
                Next i
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseNewFiles101_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
                workbook = Nothing
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname)
        End Sub
#End Region

#Region "CloseOtherFiles"
        ''' <summary>
        ''' Closes nothing. It reports whether any workbook at all is open in
        ''' ApplicationManager.Application.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Function CloseOtherFiles(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState
            Const Functionname As String = "CloseOtherFiles"
            Const ClassName As String = "TestComplete"
            Dim messageBoxContent As New MessageBoxContent
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' The body returns during the first iteration. So one open workbook is enough to
                ' produce the warning, and only an empty Workbooks collection reaches the Ok
                ' result.
                For Each workbook As Microsoft.Office.Interop.Excel.Workbook In ApplicationManager.Application.Workbooks
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AO")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Exclamation
                    Tools.TraceHelp.FinTrace(ClassName, Functionname, "ShowDialogAndWaitForManualAction")
                    ' The caller receives the General_Message_AO warning to display and must wait
                    ' for the user to close the workbooks manually.
                    Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                Next
                Tools.TraceHelp.FinTrace(ClassName, Functionname, "OK")
                ' Reached only when no workbook is open.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseOtherFiles_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
            End Try
        End Function
#End Region

#Region "CommonTasks"
        ''' <summary>
        ''' Turns the state reported by ApplicationManager.IsApplicationAlive into a ReadyState for
        ''' the caller.
        ''' </summary>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

            Const Functionname As String = "CommonTasks"
            Const ClassName As String = "TestComplete"
            Dim messageBoxContent As MessageBoxContent = Nothing
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                Select Case ApplicationManager.IsApplicationAlive
                    ' Excel is busy, so the caller gets the General_Message_AL warning and must
                    ' wait for a manual action.
                    Case ApplicationManager.ApplicationSate.IsBusy
                        messageBoxContent = New MessageBoxContent
                        messageBoxContent.Message = resources.GetStringValue("General_Message_AL")
                        messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        messageBoxContent.Buttons = MessageBoxButtons.OK
                        messageBoxContent.Icon = MessageBoxIcon.Exclamation
                        Tools.TraceHelp.FinTrace(ClassName, Functionname, "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

                    ' The Excel instance is not visible: it is disposed, the method waits 500 ms,
                    ' and the thread culture is restored. The result is None rather than Ok.
                    Case ApplicationManager.ApplicationSate.NotVisible
                        ApplicationManager.Dispose()
                        System.Threading.Thread.Sleep(500)
                        System.Threading.Thread.CurrentThread.CurrentCulture = ApplicationManager.InitialCultureInfo
                        Tools.TraceHelp.FinTrace(ClassName, Functionname, "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)

                    ' Only this state yields Ok. Any state not listed falls through to None below.
                    Case ApplicationManager.ApplicationSate.Ok
                        Tools.TraceHelp.FinTrace(ClassName, Functionname, "OK")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    Case Else
                        Tools.TraceHelp.FinTrace(ClassName, Functionname, "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)
                End Select

            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CommonTasks_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            Finally
            End Try
        End Function
#End Region

#Region "CloseAllFilesInJalralorFolders"
        ' Déverrouillage des classeurs Excel
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal pathWorkingfile As String, _
                                ByVal pathTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState
            Const Functionname As String = "CloseAllFilesInJalralorFolders"
            Const ClassName As String = "TestComplete"
            Dim messageBoxContent As New MessageBoxContent
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' Both working folders are emptied through DeleteComplete. Or does not
                ' short-circuit, so the template folder is still emptied when the working folder
                ' fails. If either fails, the General_Message_AP warning is returned for the
                ' caller to display; otherwise the result is Ok.
                If Not DeleteComplete(pathWorkingfile) Or Not DeleteComplete(pathTemplateFile) Then
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AP")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Exclamation
                    Tools.TraceHelp.FinTrace(ClassName, Functionname, "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                End If
                Tools.TraceHelp.FinTrace(ClassName, Functionname, "OK")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error)
                System.Diagnostics.Trace.TraceError("Error : " & wappex.ToString)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw wappex
            End Try
        End Function

        ' Déverrouillage des classeurs Excel
        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean
            ' Empties the folder at sPathFile through FileSystem.EmptyTheFolder and turns the
            ' outcome into a Boolean: True when no exception was raised.
            Const Functionname As String = "DeleteComplete"
            Const ClassName As String = "TestComplete"
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch ex As Exception
                System.Diagnostics.Trace.TraceWarning("Error EmptyTheFolder")
                Tools.TraceHelp.FinTrace(ClassName, Functionname, "False")
                Return False
            End Try
            Tools.TraceHelp.FinTrace(ClassName, Functionname, "True")
            Return True
        End Function
#End Region

#Region "CloseAllFilesWithName"
        ''' <summary>
        ''' Fermeture de tous les classeur excel ouvert avec le nom passé en paramètre
        ''' </summary>
        ''' <remarks></remarks>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseAllFilesWithName(ByVal nameFile As String)
            Const Functionname As String = "CloseAllFilesWithName"
            Const ClassName As String = "TestComplete"
            Dim pointLocation As Integer = -1
            Dim name As String = String.Empty
            Dim Common As New Tools.Common
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' The text after the last dot is dropped before comparing. "Report.v2.xlsx" gives
                ' "Report.v2", and a name with no dot is used whole.
                If nameFile.IndexOf(".") = -1 Then
                    name = nameFile
                Else
                    name = Common.safeSubstring(nameFile, 0, nameFile.LastIndexOf("."))
                End If
                ' Walks the collection from the end because closing a workbook shifts the indexes
                ' of those after it.
                For i As Integer = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                    ' Each open workbook name is stripped the same way. "report.V2.xlsm" becomes
                    ' "report.V2", which matches "Report.v2" once both sides are lowered, and the
                    ' workbook is closed without saving.
                    pointLocation = ApplicationManager.Application.Workbooks(i).Name.LastIndexOf(".")

                    If pointLocation = -1 Then
                        If ApplicationManager.Application.Workbooks(i).Name.ToLower = name.ToLower Then
                            ApplicationManager.Application.Workbooks(i).Close(False)
                        End If
                    ElseIf Common.safeSubstring(ApplicationManager.Application.Workbooks(i).Name, 0, pointLocation).ToLower = name.ToLower Then
                        ApplicationManager.Application.Workbooks(i).Close(False)
                    End If
                Next

            Catch WappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                ' Other exceptions, including the NullReferenceException from a Nothing nameFile,
                ' are wrapped and logged as a warning but not rethrown, so the caller continues as
                ' if the call succeeded.
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseAllFilesWithName_Error)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                System.Diagnostics.Trace.TraceWarning("Error : " & wappex.ToString)
            End Try
        End Sub
#End Region

#Region "CloseExplorerWindow"
        ''' <summary>
        ''' Fermeture des fenêtres Explorer.exe ouvertes sur le dossier des exercices.
        ''' </summary>
        ''' <remarks></remarks>
        <Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Shared Sub CloseExplorerWindow(ByVal resources As Client.Plugin.Base.V1.ResourceManager)
            Const Functionname As String = "CloseExplorerWindow"
            Const ClassName As String = "TestComplete"
            Tools.TraceHelp.DebutTrace(ClassName, Functionname)
            Try
                ' ShellWindows enumerates the open shell windows, which are exposed as
                ' InternetExplorer objects whatever their host process is.
                Dim windows As SHDocVw.ShellWindows = New SHDocVw.ShellWindowsClass()
                For Each window As SHDocVw.InternetExplorer In windows
                    ' FullName is the path of the hosting executable. Only windows whose file name
                    ' without extension is "explorer" are considered, so browser windows are left
                    ' alone.
                    If System.IO.Path.GetFileNameWithoutExtension(window.FullName).ToLower = "explorer" Then
                        ' LocationURL is percent-encoded, so "%20" must become a space before
                        ' comparing against the folder name; decoding uses the system default
                        ' encoding.
                        Dim url As String = System.Web.HttpUtility.UrlDecode(window.LocationURL, System.Text.Encoding.Default)
                        ' A case-insensitive substring test against the base resource
                        ' JalralorExercise_Folder. Any window whose decoded location contains that
                        ' text is closed, including windows on its subfolders.
                        If url.ToLower.Contains(resources.GetBaseStringValue("JalralorExercise_Folder").ToLower) Then
                            window.Quit()
                        End If
                    End If
                Next
            Catch wappEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                Throw
            Catch ex As Exception
                ' Other exceptions are wrapped and logged as a warning but not rethrown, so a
                ' failure while closing Explorer windows does not stop the caller.
                Dim wappex As New WindowsApplicationException("Une erreur est survenue dans la fonction " & Functionname & " du " & ClassName, ex)
                wappex.ErrorNumber = Convert.ToInt64(enuExceptionNumber.TestComplete_CloseExplorerWindow_Error)
                Tools.TraceHelp.FinTrace(ClassName, Functionname)
                System.Diagnostics.Trace.TraceWarning("Error : " & wappex.ToString)
            End Try
        End Sub
#End Region

    End Class
End Namespace
