' Runs one graded Outlook exercise through the plugin lifecycle phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, overriding each phase of AssignedUnitModel. Every
' phase calls its My.Component helpers in a fixed order, returns the first ReadyState that is not
' Ok, and defers to the base implementation only when all steps succeed. Unexpected exceptions are
' wrapped in a WindowsApplicationException that carries the phase's number from
' enuExceptionNumber, while WindowsApplicationException is rethrown unchanged. The userParameters
' field links the ends of the run: PreInit saves registry values and user parameters into it, and
' TestComplete restores them. Test scores 100 only when a named dialog window is found and reports
' visible calendar options; otherwise it scores 0.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Friend Class AU7x6304
    Inherits AssignedUnitModel

#Region "Variables membres"

    ''' <summary>
    ''' Shared state between phases: filled by SaveRegistryValues and SaveParamUser in PreInit and
    ''' read back by RestoreParamUser and RestoreRegistryValues in TestComplete, so the same
    ''' instance must live across the whole lifecycle.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    Dim jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Used in PreInit to open a maximized explorer on the calendar, and in Init to display the
    ''' default calendar folder.
    ''' </summary>
    Dim common As New Tools.Common
    ''' <summary>
    ''' Used only in Test to locate the dialog window by title and class and to bring it to the
    ''' foreground.
    ''' </summary>
    Dim dialogBox As New Tools.DialogBox

#End Region

#Region "Enum "
    ''' <summary>
    ''' One error number per lifecycle phase, in phase order, assigned to the wrapping exception in
    ''' that phase's generic catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'PreInit
        AU7x6304_PreInit_Error = 43506611
        'Init
        AU7x6304_Init_Error = 43506612
        'InitComplete
        AU7x6304_InitComplete_Error = 43506613
        'PreTest
        AU7x6304_PreTest_Error = 43506614
        'Test
        AU7x6304_Test_Error = 43506615
        'TestComplete
        AU7x6304_TestComplete_Error = 43506616
    End Enum
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get

    End Property


    'Surcharge du champs Paths
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' Casts the base Paths to the Outlook component's Paths type; if the base holds
            ' another type, CType throws InvalidCastException, which inside a phase's Try block is
            ' wrapped with that phase's error number.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            ' The setter writes straight to the base property, so the shadowed and base views
            ' always share one stored value.
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Runs the readiness checks in order and stops at the first non-Ok state, so later steps,
    ''' including the registry and user-parameter saves, never run after a failed check.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim renvoi As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            renvoi = My.Component.PreInit.initAU(Resources)
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            renvoi = My.Component.PreInit.IsValidApplication()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            renvoi = My.Component.PreInit.IsDialogBoxClosed()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            ' Saves registry values before CommonTasks runs, so TestComplete can restore the state
            ' that existed before this exercise touched anything.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            renvoi = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            renvoi = My.Component.PreInit.isCorrectAccount()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            ' User parameters are saved only after the account check passes; an earlier return
            ' leaves this part of userParameters unsaved.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the calendar view maximized so the learner starts from a known window state.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            renvoi = My.Component.PreInit.FinalTasks()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return renvoi
            End If

        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit error number and the original as
            ' inner exception, logged, and rethrown.
            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_PreInit_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exJalralor

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check above returned Ok; the base class then supplies the final
        ' ready state.
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim folderIn As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfosTemp As Client.Plugin.Base.Component.FolderInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            ' A non-Ok state from CommonTasks ends Init at once, before the calendar folder is
            ' displayed.
            Dim renvoi As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()

            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return renvoi
            End If

            folderInfosTemp = New Client.Plugin.Base.Component.FolderInfos()
            folderInfosTemp.SourceFolder = Me.Paths.SourceFilePath
            folderInfosTemp.DestinationFolder = Me.Paths.Workingfolder

            ' Reaches the default calendar folder through the MAPI namespace of the running
            ' Outlook application and shows it.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            My.Component.Init.FinalTasks()

        Catch exWindows As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_Init_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exJalralor

        Finally
            folderInfosTemp = Nothing
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Two steps, CommonTasks then FinalTasks; the first non-Ok state is returned and the base
    ''' InitComplete runs only when both are Ok.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim renvoi As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return renvoi
            End If

            renvoi = My.Component.InitComplete.FinalTasks()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return renvoi
            End If

        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_InitComplete_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exJalralor

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim folderIn As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim renvoi As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            ' Fails the phase when hasExplorer reports no Outlook explorer window, before the
            ' application is activated.
            renvoi = My.Component.PreTest.hasExplorer()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return renvoi

            ' Activation happens after the explorer check and before FinalTasks.
            My.Component.ApplicationManager.Activate(False)

            renvoi = My.Component.PreTest.FinalTasks()
            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return renvoi
            End If

        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_PreTest_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exJalralor
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' The caller's result is replaced by a fresh object first, so the score and message always
    ''' come from this run; failing the exercise still returns an Ok state because it is a grade,
    ''' not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Dim uiHelper As UIManager = Nothing

        Try

            Dim hwnd As New IntPtr
            ' The resource holds dialog names separated by ';'; only the first entry is searched
            ' for, and a value without ';' yields that whole string as the single name.
            Dim dialogBoxNames As String() = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(Convert.ToChar(";"))

            ' Looks for a top-level window whose title is the first dialog name and whose window
            ' class is "NUIDialog".
            hwnd = dialogBox.findHwndWindow(dialogBoxNames(0), "NUIDialog")
            ' A zero handle means no such dialog is open: score 0 with message Html_Response_A,
            ' and no further checks run.
            If hwnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The dialog is brought to the foreground before UIManager inspects it.
            dialogBox.setForeGroundHwnd(hwnd)

            uiHelper = New UIManager()
            ' The dialog exists but calendar options are not visible in it: score 0 with message
            ' Html_Response_B.
            If Not uiHelper.isVisibleCalendarOptions(hwnd) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both checks passed, so full marks with the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_Test_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exJalralor

        Finally
            uiHelper = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        ' Test returns its own Ok state rather than calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim folderIn As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objPara As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            ' If CommonTasks is not Ok, registry values are restored and the state returned,
            ' except for ShowDialogAndWaitForManualAction, which is returned with nothing
            ' restored; user parameters are not restored on either early path.
            Dim renvoi As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If renvoi.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return renvoi
            End If

            ' On the normal path both saved sets are put back, undoing the saves made in PreInit,
            ' before FinalTasks receives the component Paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)

        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim exJalralor As WindowsApplicationException
            exJalralor = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exJalralor.ErrorNumber = CInt(enuExceptionNumber.AU7x6304_TestComplete_Error)
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exJalralor
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
