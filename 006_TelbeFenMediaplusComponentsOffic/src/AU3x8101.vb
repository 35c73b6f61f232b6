' Runs one assigned unit through the host's lifecycle phases against Word. PreInit checks the
' application, empties the exercise folder, trims the recent-file lists and saves the recent-file
' display count. Init copies the source file into the working folder, and PreTest attaches to the
' running Word instance and brings it forward. TestComplete records the results, closes files,
' removes the destination file from Word's recent list and shuts Word down. The phases share the
' maxDisplayRecentFiles field and the Word application held by My.Component.ApplicationManager, so
' the count is restored only if PreInit ran first. Each phase calls its base phase only when
' nothing returned early.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports OfficeInterop = Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word

'' <summary>
'' Classe de l'unité activable 3x8101
'' </summary>
Friend Class AU3x8101 : Inherits AssignedUnitModel
    Private userParameters As UserParameters
    Private fileDate As DateTime
    Private document As OfficeInterop.Word.Document = Nothing
    Private AppManager101 As My.Component.PreInit.AU101
    ''' <summary>
    ''' Holds the recent-file display count read in PreInit. A value of -1 means the count was never
    ''' read, and TestComplete then leaves that setting alone.
    ''' </summary>
    Private maxDisplayRecentFiles As Integer = -1

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase, so a logged failure shows which
    ''' phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8101_PreInit_Error = 74521220
        AU3x8101_Init_Error = 74521221
        AU3x8101_InitComplete_Error = 74521222
        AU3x8101_PreTest_Error = 74521223
        AU3x8101_Test_Error = 74521224
        AU3x8101_TestComplete_Error = 74521225
    End Enum

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Initialisation"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit from each phase calls FinTrace to pair with this DebutTrace, including early
        ' returns and both Catch blocks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ' Each check returns early with its non-Ok state, so the cleanup below and
            ' MyBase.PreInit run only when both checks pass.
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ReadyState = My.Component.PreInit.IsApplicationStarted(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If
            '
            'vider le dossier JalralorExercices
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'nettoyer la liste des documents récents
            Dim reg As New Tools.Registry
            ' Entries matching the destination file name are removed, then the exercise folder
            ' entries. After that the display count is read and forced to zero, and TestComplete
            ' restores the count read here.
            reg.CleanRecentFiles(Resources.GetStringValue("File_DestinationName_1"))

            'nettoyer la liste des documents récents JALRALOR Exercise
            reg.CleanRecentFolders(Resources.GetStringValue("JalralorExercise_Folder"))

            'sauvegarder la valeur de max document récents
            maxDisplayRecentFiles = reg.maxDisplayRecentFiles(-1)
            'change the display max of recent files
            reg.maxDisplayRecentFiles(0)

            ' AU101 is built from the source file path and passed to CommonTasks along with the
            ' process name.
            AppManager101 = New My.Component.PreInit.AU101(Paths.SourceFilePath)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, AppManager101)

        Catch we As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged with Throw, which keeps its
            ' stack trace; only other exceptions get wrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and logged before
            ' being thrown, and every phase repeats this pattern.
            Dim we = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU3x8101_PreInit_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after every step succeeded, and the base class supplies the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fInfo As Client.Plugin.Base.Component.FileInfos
        Try
            ' The copy goes from Paths.SourceFilePath into the working folder, renaming
            ' File_SourceName_1 to File_DestinationName_1. TestComplete later searches Word's
            ' recent files by that destination name.
            Dim fInfos As New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            fInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fInfos.FileInfosList.Add(fInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fInfos)

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim we = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU3x8101_Init_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we

        Finally
            ' Cleared in Finally so the reference is dropped on success and on failure alike.
            fInfo = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try block is empty, so this phase only traces and defers to MyBase.InitComplete.
        Try

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim we = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU3x8101_InitComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Test"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ' When the Word check fails, the phase returns that state and never attaches to Word.
            ReadyState = My.Component.PreTest.hasAppWord(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Attaches to an already running Word instance. When this yields Nothing, CommonTasks
            ' is skipped, but the process is still activated below.
            My.Component.ApplicationManager.Application = My.Component.ApplicationManager.getActiveObject("Word.Application")

            If Not My.Component.ApplicationManager.Application Is Nothing Then
                ReadyState = My.Component.PreTest.CommonTasks(Resources, True)
                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ReadyState
                End If

            End If

            ' The window is activated only while the Word process is alive, and it is maximized
            ' only if the COM object was obtained.
            If Not My.Component.ApplicationManager.getProcess.HasExited Then
                AppActivate(My.Component.ApplicationManager.getProcess.Id)
            End If

            If Not My.Component.ApplicationManager.Application Is Nothing Then
                My.Component.ApplicationManager.Application.WindowState = OfficeInterop.Word.WdWindowState.wdWindowStateMaximize
            End If

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU3x8101_PreTest_Error
            Trace.TraceError("Error " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "End"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ReadyState As AssignedUnit.ReadyState
        Dim closeState As AssignedUnit.ReadyState
        Dim reg As New Registry

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The saved count is restored before any early return, so every path through this
            ' phase puts it back whenever PreInit recorded it.
            If maxDisplayRecentFiles <> -1 Then
                reg.maxDisplayRecentFiles(maxDisplayRecentFiles)
            End If

            If Not My.Component.ApplicationManager.getProcess.HasExited Then
                AppActivate(My.Component.ApplicationManager.getProcess.Id)
            End If

            ' A second attach attempt covers the case where PreTest found no running instance.
            If My.Component.ApplicationManager.Application Is Nothing Then
                My.Component.ApplicationManager.Application = My.Component.ApplicationManager.getActiveObject("Word.Application")
            End If

            ' With no COM object to close documents through, every WINWORD process is closed by
            ' shell with a one-second pause after each. Then the working and exercise folders are
            ' cleared of open files and the start-screen registry value is restored.
            If My.Component.ApplicationManager.Application Is Nothing Then
                For Each p As Process In Process.GetProcessesByName("WINWORD")
                    My.Component.ApplicationManager.closeWdProcessByShell(p.Id)
                    Threading.Thread.Sleep(1000)
                Next
                ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState
                End If
                restoreBootScreenRegistry()
            Else

                'record des taches realises avec succes
                ReadyState = My.Component.TestComplete.CommonTasks(Resources, True)
                ' A None state from CommonTasks still triggers the folder cleanup, and that
                ' cleanup's own failure state takes precedence; any other non-Ok state skips it.
                ' Either way Word is shut down and the CommonTasks state is returned.
                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                        closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                        If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return closeState
                        End If
                    End If
                    ' Dispose runs before the process is killed. The COM reference is then
                    ' released and cleared, so the next attach starts from Nothing.
                    My.Component.ApplicationManager.Dispose()
                    If Not My.Component.ApplicationManager.getProcess.HasExited Then
                        My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
                    End If
                    My.Component.ApplicationManager.ReleaseObject(My.Component.ApplicationManager.Application)
                    My.Component.ApplicationManager.Application = Nothing
                    Threading.Thread.Sleep(1000)
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState
                End If

                ' On success, the working file, new files and other open files are closed in that
                ' order. A failure from CloseOtherFiles returns before the recent-file list is
                ' touched.
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)
                My.Component.TestComplete.CloseNewFiles()
                ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState
                End If

                ' delete tha last saved file (restore button in word)
                For Each oRecentFile As OfficeInterop.Word.RecentFile In My.Component.ApplicationManager.Application.RecentFiles
                    ' Matching is a case-insensitive substring test, so an entry named
                    ' "EXERCISE.DOCX" is deleted when the destination name is "exercise.docx".
                    If oRecentFile.Name.ToLower().Contains(Resources.GetStringValue("File_DestinationName_1").ToLower) Then
                        oRecentFile.Delete()
                    End If
                Next

                ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState
                End If

                ' Same shutdown order as the failure path above, followed by restoring the
                ' start-screen registry value.
                My.Component.ApplicationManager.Dispose()
                If Not My.Component.ApplicationManager.getProcess.HasExited Then
                    My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
                End If
                My.Component.ApplicationManager.ReleaseObject(My.Component.ApplicationManager.Application)
                My.Component.ApplicationManager.Application = Nothing
                Threading.Thread.Sleep(1000)
                restoreBootScreenRegistry()

            End If

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU3x8101_TestComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we

        End Try
        ' Reached only when no step returned early, and MyBase.TestComplete gives the final state.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Disposes the application manager and closes the Word process by shell if it is still
    ''' running, matching the first two steps of the shutdown sequence in TestComplete.
    ''' </summary>
    Private Sub quit101App()
        My.Component.ApplicationManager.Dispose()
        If Not My.Component.ApplicationManager.getProcess.HasExited Then
            My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
        End If
    End Sub

    ' revert registery key
    Private Sub restoreBootScreenRegistry()
        Dim rk As Microsoft.Win32.RegistryKey

        ' Opened writable under the current user's Word 16.0 options, and nothing is written when
        ' the key doesn't exist. The value restored comes from
        ' ApplicationManager.currentUserRegkey and is stored as a DWord.
        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Word\Options", True)
        If (rk IsNot Nothing) Then
            rk.SetValue("DisableBootToOfficeStart", My.Component.ApplicationManager.currentUserRegkey.disableBootToOfficeStart, Microsoft.Win32.RegistryValueKind.DWord)
            rk.Close()
        End If
    End Sub

#End Region

End Class
