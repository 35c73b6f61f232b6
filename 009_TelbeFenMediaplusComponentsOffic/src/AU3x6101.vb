' Runs one exercise unit built on Word through the plugin's lifecycle phases, where each phase
' returns a ReadyState. PreInit checks the application, empties the destination folder, clears
' recent-file and recent-folder entries and runs shared start-up tasks. Init copies the exercise
' source file into the working folder. PreTest attaches to the running Word instance, stores it in
' the shared My.Component.ApplicationManager, then brings the window forward and maximizes it.
' TestComplete uses that same shared instance to close documents, end Word and restore a Word
' registry option. A non-Ok state from any check is returned at once, and the base implementation
' of that phase is then skipped.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x6101
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Each phase puts its own number into ErrorNumber when it wraps an unexpected exception, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6101_PreInit_Error = 22371801
        AU3x6101_Init_Error = 22371802
        AU3x6101_InitComplete_Error = 22371803
        AU3x6101_PreTest_Error = 22371804
        AU3x6101_Test_Error = 22371805
        AU3x6101_TestComplete_Error = 22371806
    End Enum

    Private userParameters As AssignedUnits.Tools.UserParameters
    Private fileDate As Date
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' A new instance is created on every PreInit run and handed to PreInit.CommonTasks together
    ''' with the process name.
    ''' </summary>
    Dim AppManager101 As My.Component.PreInit.AU101

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Every phase reads its folders through this typed view of the inherited pioPaths field, so
    ''' assigning it changes the paths used by all later phases.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "AssignedUnitModel implementation"

    ''' <summary> 
    ''' Pré - Initialisation de la classe 
    ''' </summary> 
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path, including early returns and both catch blocks, calls FinTrace before
        ' leaving, which keeps each DebutTrace paired with one FinTrace.
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            ' The validity check and the started check run in that order, and the first non-Ok
            ' state is returned as is, so the folder is not emptied and MyBase.PreInit is not
            ' reached.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsApplicationStarted(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If
            'Vidage du répertoire destination
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            ' The destination file name and the exercise folder setting are passed to the registry
            ' helper before the file is copied in by Init.
            Dim regis As New AssignedUnits.Tools.Registry
            regis.CleanRecentFiles(Resources.GetStringValue("File_DestinationName_1"))
            regis.CleanRecentFolders(Resources.GetStringValue("JalralorExercise_Folder"))

            ' CommonTasks receives the application process name, the resources and this fresh
            ' manager instance.
            AppManager101 = New My.Component.PreInit.AU101
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, AppManager101)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is already in the plugin's own form, so it is rethrown
            ' unchanged after the trace is closed.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's error number, logged through
            ' Trace.TraceError and thrown. The original is kept as the inner exception.
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU3x6101_PreInit_Error
            Trace.TraceError("Error : " + wax.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wax
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result becomes the phase result only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim sfi As Client.Plugin.Base.Component.FolderInfos
        Dim fi As Client.Plugin.Base.Component.FileInfos
        Try
            ' The copy request holds one file pair, from SourceFilePath to the working folder,
            ' renamed from File_SourceName_1 to File_DestinationName_1. That is the same
            ' destination name PreInit passed to the registry helper.
            sfi = New Client.Plugin.Base.Component.FolderInfos
            sfi.SourceFolder = Paths.SourceFilePath
            sfi.DestinationFolder = Paths.WorkingFolder(Resources)
            fi = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            sfi.FileInfosList.Add(fi)

            'Copie des fichiers contenus dans un répertoire vers un autre répertoire
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sfi)

        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU3x6101_Init_Error
            Trace.TraceError("Error : " + wax.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wax
        Finally
            ' The Finally block runs on success and after either catch block has thrown, so both
            ' locals are cleared on every path.
            sfi = Nothing
            fi = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase post initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' The Try block is empty, so this phase only traces and returns MyBase.InitComplete.
        Try

        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU3x6101_InitComplete_Error
            Trace.TraceError("Error : " + wax.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wax
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' If the Word check is not Ok, PreTest returns before trying to attach to Word.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreTest.hasAppWord(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' The attached Word object is stored on the shared ApplicationManager so that
            ' TestComplete can reuse it instead of attaching again.
            My.Component.ApplicationManager.Application = CType(My.Component.ApplicationManager.getActiveObject("Word.Application"), Microsoft.Office.Interop.Word.Application)

            If My.Component.ApplicationManager.Application IsNot Nothing Then
                ' PreTest.CommonTasks runs only when attaching gave an object. When Application is
                ' Nothing, PreTest goes on to the activation step without it.
                myReadyState = My.Component.PreTest.CommonTasks(Resources, True)
                If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return myReadyState
                End If
            End If

            ' The window is activated by process id only while the managed process is still
            ' running.
            If My.Component.ApplicationManager.getProcess.HasExited = False Then
                AppActivate(My.Component.ApplicationManager.getProcess.Id)
            End If

            If My.Component.ApplicationManager.Application IsNot Nothing Then
                ' The maximize step is guarded again because Application may still be Nothing
                ' after the attach attempt.
                My.Component.ApplicationManager.Application.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU3x6101_PreTest_Error
            Trace.TraceError("Error " + wax.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wax
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Activation comes first so that the closing steps below act on a foreground Word
            ' window.
            If My.Component.ApplicationManager.getProcess.HasExited = False Then
                AppActivate(My.Component.ApplicationManager.getProcess.Id)
            End If

            ' The attach is retried here when PreTest did not store an instance.
            If My.Component.ApplicationManager.Application Is Nothing Then
                My.Component.ApplicationManager.Application = CType(My.Component.ApplicationManager.getActiveObject("Word.Application"), Microsoft.Office.Interop.Word.Application)
            End If

            'Cas testcomplete avant INIT de l'AU
            If My.Component.ApplicationManager.Application Is Nothing Then
                ' With no Word object to automate, each WINWORD process is closed through the
                ' shell one at a time, with a one-second pause after each. Three running
                ' processes, for example, add about three seconds before the folders are handled.
                For Each pr As Process In System.Diagnostics.Process.GetProcessesByName("WINWORD")
                    My.Component.ApplicationManager.closeWdProcessByShell(pr.Id)
                    System.Threading.Thread.Sleep(1000)
                Next

                Dim myReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Me.Paths(Resources), Resources)
                If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return myReadyState
                End If

                restoreBootScreenRegistry()
                ' Exit Try jumps past the End Try, so this branch still reaches the closing trace
                ' and MyBase.TestComplete.
                Exit Try
            End If

            ' A None state from CommonTasks still closes the files in the exercise folders. Any
            ' non-Ok state then tears Word down and is returned, which skips the registry restore
            ' and MyBase.TestComplete.
            Dim myReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, True)
            If myReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If myReadyState2.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim myReadyState3 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Me.Paths(Resources), Resources)
                    If myReadyState3.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return myReadyState3
                    End If
                End If

                ' Teardown order is Dispose, then the shell close if the process is alive, then
                ' releasing the COM object and clearing the shared reference, then a one-second
                ' wait.
                My.Component.ApplicationManager.Dispose()
                If My.Component.ApplicationManager.getProcess.HasExited = False Then
                    My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
                End If
                My.Component.ApplicationManager.ReleaseObject(My.Component.ApplicationManager.Application)
                My.Component.ApplicationManager.Application = Nothing
                System.Threading.Thread.Sleep(1000)

                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState2
            End If

            ' On the normal path, working file 1 is closed first, then new files, then other
            ' files, and last everything left in the exercise folders. A non-Ok state stops the
            ' sequence.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            My.Component.TestComplete.CloseNewFiles()
            Dim myReadyState4 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myReadyState4.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState4
            End If

            Dim myReadyState5 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Me.Paths(Resources), Resources)
            If myReadyState5.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState5
            End If

            ' The same teardown as the failure branch runs here, followed by the registry restore.
            My.Component.ApplicationManager.Dispose()
            If My.Component.ApplicationManager.getProcess.HasExited = False Then
                My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
            End If
            My.Component.ApplicationManager.ReleaseObject(My.Component.ApplicationManager.Application)
            My.Component.ApplicationManager.Application = Nothing
            System.Threading.Thread.Sleep(1000)

            Me.restoreBootScreenRegistry()

        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU3x6101_TestComplete_Error
            Trace.TraceError("Error : " + wax.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wax
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' This performs only the first two teardown steps: it does not release the COM object or clear
    ''' ApplicationManager.Application.
    ''' </summary>
    Private Sub quit101App()
        My.Component.ApplicationManager.Dispose()
        If My.Component.ApplicationManager.getProcess.HasExited = False Then
            My.Component.ApplicationManager.closeWdProcessByShell(My.Component.ApplicationManager.getProcess.Id)
        End If
    End Sub
    ''' <summary>
    ''' Restaure la valeur d'origine de la clé de registre indiquant si l'écran de démarrage de Word doit être affiché au démarrage de Word
    ''' </summary>      
    Private Sub restoreBootScreenRegistry()
        ' The key is opened writable. If it does not exist, nothing is written.
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Word\Options", True)
        If rk IsNot Nothing Then
            ' The value saved in ApplicationManager.currentUserRegkey is written back as a DWord
            ' under DisableBootToOfficeStart.
            rk.SetValue("DisableBootToOfficeStart", My.Component.ApplicationManager.currentUserRegkey.disableBootToOfficeStart, Microsoft.Win32.RegistryValueKind.DWord)
            rk.Close()
        End If
    End Sub

#End Region

End Class
