' Runs one Outlook exercise through the plugin's lifecycle phases, calling PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in turn. Each phase hands its work to the matching
' My.Component helper, stops at the first ReadyState that is not Ok and returns it, and otherwise
' returns the base class result. The userParameters field is shared across phases: PreInit saves
' registry values and user settings into it and TestComplete restores them, so the same instance
' must live from PreInit through TestComplete. Test scores the user by whether a given dialog
' window is open. WindowsApplicationException passes through unchanged, and any other exception is
' wrapped with an error number for its phase.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports PluginAssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Class AU7x6404
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the registry values and user settings captured in PreInit until TestComplete restores
    ''' them; replacing this instance between those phases would lose what was saved.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows Outlook windows: the maximized inbox in PreInit and the active explorer's current
    ''' folder in Init.
    ''' </summary>
    Private commonTool As New Tools.Common
    ''' <summary>
    ''' Used only by Test to look up the dialog window's handle.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Each member after the first is one more than the one before it, so the six phase codes are
    ''' consecutive (Init_Error is the base plus 1, TestComplete_Error the base plus 5). Inserting a
    ''' member would shift every code after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6404_PreInit_Error = &H28898CD
        AU7x6404_Init_Error
        AU7x6404_InitComplete_Error
        AU7x6404_PreTest_Error
        AU7x6404_Test_Error
        AU7x6404_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a typed view. The getter casts whatever the base holds to
    ''' Component.Paths, and the setter stores the value straight into the base property.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property


    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The checks run in a fixed order and the first state that is not Ok is returned at once.
        ' Later steps, such as saving user settings or showing the inbox, then do not run.
        Try
            'Initialize components
            Dim currentState = My.Component.PreInit.initAU(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Check if application is good version
            currentState = My.Component.PreInit.IsValidApplication()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Check DialogBox is hidden
            currentState = My.Component.PreInit.IsDialogBoxClosed()
            ' The dialog must be closed before the exercise starts, because Test later awards
            ' points only when that dialog is found open.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Save old registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Do common tasks (Create jalralor folder)
            currentState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' Registry values were saved into userParameters just above, before the folder task,
            ' and they stay there until TestComplete restores them.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Check exist account exercise in Outlook
            currentState = My.Component.PreInit.isCorrectAccount()
            ' If the account check passes, the user settings are stored and the inbox explorer is
            ' shown maximized before the final tasks run.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Store user settings
            My.Component.PreInit.SaveParamUser(userParameters)

            'Display the inbox explorer
            commonTool.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Do specific tasks
            currentState = My.Component.PreInit.FinalTasks()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return currentState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying the PreInit code, and it is logged as an error before being thrown.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exp
        End Try

        ' Reached only when every check returned Ok; the final verdict then comes from the base
        ' class PreInit.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        'Return MyBase.PreInit(). If return Ready -> all is well
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can reach it.
        Dim foldersInfos As PluginComponent.FolderInfos
        Try
            'Do specific tasks
            Dim currentState = My.Component.Init.CommonTasks()
            ' A state other than Ok returns before the folder information is built and before the
            ' explorer is shown.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return currentState
            End If

            ' Fills the folder information from Paths, with the source file path as the source and
            ' the working folder as the destination.
            foldersInfos = New PluginComponent.FolderInfos
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.Workingfolder

            'Open Outlook explorer
            commonTool.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            'Do specific Tasks
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' The message text is the same as in InitComplete, so the two phases are told apart
            ' only by the error number, Init_Error here and InitComplete_Error there.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_Init_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exp
        Finally
            ' The Finally block runs on a normal exit, on an early return and when an exception is
            ' thrown.
            foldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        'Return MyBase.Init(). If return Ready -> all is well
        Return MyBase.Init()
    End Function


    'This function is called after the user test exercise
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' There are two steps, the common tasks and then the final tasks, and each one can end the
        ' phase with its own state.
        Try
            'Do common tasks
            Dim currentState = My.Component.InitComplete.CommonTasks()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return currentState
            End If

            'Do specific tasks
            currentState = My.Component.InitComplete.FinalTasks()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return currentState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        'Return MyBase.InitComplete(). If return Ready -> all is well
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Do common tasks
            Dim currentState = My.Component.PreTest.CommonTasks()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Check the current explorer is the mediaplus explorer
            currentState = My.Component.PreTest.hasExplorer()
            ' Only after this check passes is the application brought forward with
            ' Activate(False), before the final tasks run.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return currentState
            End If

            'Activate application
            My.Component.ApplicationManager.Activate(False)

            'Do final tasks
            currentState = My.Component.PreTest.FinalTasks()
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return currentState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        'Return MyBase.PreTest(). If return Ready -> all is well
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As PluginAssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Because result is ByRef, the caller's variable is replaced with a fresh Result before
        ' any check runs, so earlier contents never carry over.
        result = New PluginAssignedUnit.Result()

        Try
            ' Looks for a window whose names come from the var_dialogboxnames resource and whose
            ' class is NUIDialog. A handle of zero means no window was found, which gives a score
            ' of 0 with the Html_Response_A message. The phase still returns Ok, because a wrong
            ' answer is not an error.
            If dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames"), "NUIDialog").ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Any window found, meaning any nonzero handle, gives the full score of 100 with the
            ' well-done message, so this test scores either 0 or 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_Test_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        'Return Ready -> all is well
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Do common tasks
            Dim currentState = My.Component.TestComplete.CommonTasks()
            ' When the common tasks fail, the registry values are restored and the state is
            ' returned. The exception is ShowDialogAndWaitForManualAction, where the registry is
            ' left untouched and only the state is returned.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If currentState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return currentState
            End If

            'Restore old paramUser values
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Restore old registry values
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Restore final tasks
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU7x6404_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exp
        End Try

        ' Reached after the user settings are restored, then the registry values, and after the
        ' final tasks have received Paths.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        'Return MyBase.TestComplete(). If return Ready -> all is well
        Return MyBase.TestComplete()
    End Function


End Class
