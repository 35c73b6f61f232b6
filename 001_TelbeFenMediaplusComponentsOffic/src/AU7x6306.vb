' Runs one Outlook-based assessed step through a fixed chain of workflow phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase calls My.Component helpers in a set
' order and returns the first ReadyState that is not Ok; when every check passes, it defers to the
' base class. The setup phases store registry values and user parameters in userParams, open the
' calendar maximized and apply a month-sorted calendar view. Test then scores 0 or 100 from a
' dialog window's text and one checkbox, and TestComplete undoes the setup. Exceptions other than
' WindowsApplicationException are wrapped and tagged with the number for their phase.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component

Friend Class AU7x6306
    Inherits AssignedUnitModel
#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on the wrapped WindowsApplicationException, one per workflow phase, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6306_PreInit_Error = 42506706
        AU7x6306_Init_Error = 42506707
        AU7x6306_InitComplete_Error = 42506709
        AU7x6306_PreTest_Error = 42506710
        AU7x6306_Test_Error = 42506711
        AU7x6306_TestComplete_Error = 42506713
    End Enum
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Shared across phases: PreInit fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete reads it back through the matching Restore calls, so the same instance must
    ''' live from PreInit to TestComplete.
    ''' </summary>
    Private userParams As New UserParameters()
    ''' <summary>
    ''' Holds the view work for both ends of the workflow: InitComplete applies the view and
    ''' TestComplete deletes it.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager()
    Private commonTool As New Tools.Common()
    ''' <summary>
    ''' Used by Test to grade the dialog and by UncheckOption to reset it, with the same window
    ''' lookup in both.
    ''' </summary>
    Private dialogBoxTool As New DialogBox()
#End Region

#Region "Operations Assigned Unit : Do not modify the code"
    Public Overrides ReadOnly Property Guid As System.Guid

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Has no storage of its own and reads and writes MyBase.Paths directly. PreInit passes it to
    ''' CommonTasks, Init reads its source and working folders, and TestComplete hands it to
    ''' FinalTasks.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(Value As Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#Region "Implémentation des méthodes du Workflow"


    ''' <summary>
    ''' Runs each check in order and stops at the first non-Ok state, so later checks assume the
    ''' earlier ones passed. For example, CommonTasks runs only once a printer exists and the dialog
    ''' is closed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim re As AssignedUnit.ReadyState

            re = My.Component.PreInit.initAU(Resources)
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreInit.IsValidApplication()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreInit.IsDialogBoxClosed()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            ' Saves registry values before the later checks and before any setup changes, so
            ' TestComplete has the prior values to restore even if a later PreInit step fails.
            My.Component.PreInit.SaveRegistryValues(userParams)

            re = My.Component.ApplicationManager.IsPrinterExist()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreInit.CommonTasks(AuResources.ApplicationProcessName, Paths)
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreInit.isCorrectAccount()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            My.Component.PreInit.SaveParamUser(userParams)

            ' Later phases act on ActiveExplorer().CurrentFolder instead of fetching the calendar
            ' again, so they depend on the explorer opened here.
            commonTool.displayExplorer(Global.Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Global.Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            re = My.Component.PreInit.FinalTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return re
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base implementation's state becomes this
        ' phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Runs the common Init tasks, fills a FolderInfos from Paths (SourceFilePath as source,
    ''' Workingfolder as destination) and redisplays the active explorer's current folder before the
    ''' final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim sourceFolder As Global.Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim sourceFile As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim sourceFolderPath As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim destinationFolder As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            Dim re As AssignedUnit.ReadyState

            re = My.Component.Init.CommonTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return re
            End If

            sourceFolderPath = New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            sourceFolderPath.SourceFolder = Paths.SourceFilePath
            sourceFolderPath.DestinationFolder = Paths.Workingfolder

            ' Needs an active explorer. If ActiveExplorer() returns Nothing, the member access
            ' throws, and the general Catch below wraps that as AU7x6306_Init_Error.
            commonTool.displayFolder(ApplicationManager.Application.ActiveExplorer().CurrentFolder)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_Init_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objEx
        Finally
            ' Runs on every exit path, including the early return and both rethrows.
            sourceFolderPath = Nothing
            sourceFile = Nothing
            destinationFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Applies the calendar view between the common and final InitComplete tasks, so the view is in
    ''' place before PreTest runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim re As AssignedUnit.ReadyState

            re = My.Component.InitComplete.CommonTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return re
            End If

            ' Applies a calendar-type view named "JALRALOR", sorted by month, to whatever folder
            ' the active explorer shows. After PreInit, that is the calendar.
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.calendarView, JalralorFolderManager.sort.byMonth, False)


            re = My.Component.InitComplete.FinalTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return re
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks again that a printer exists, then runs the common tasks and confirms an explorer
    ''' exists. Only then does it call Activate(False), because activation without an explorer would
    ''' have nothing to act on.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim targetFolder As Global.Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim re As AssignedUnit.ReadyState

            re = My.Component.ApplicationManager.IsPrinterExist()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreTest.CommonTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            re = My.Component.PreTest.hasExplorer()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return re
            End If

            My.Component.ApplicationManager.Activate(False)

            re = My.Component.PreTest.FinalTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return re
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Always replaces the ByRef result first, so the caller never sees a stale score. A failed
    ''' check still returns ReadyState Ok, with the score set to 0: a wrong answer is a graded
    ''' outcome, not a workflow error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New AssignedUnit.Result
        Dim windowHwnd As IntPtr

        Try

            ' Uses only the first entry of the semicolon-separated resource; with a value such as
            ' "X;Y", only "X" is searched for.
            windowHwnd = dialogBoxTool.getHwndWindow(AuResources.GetStringValue("var_dialogboxnames").Split(";"c)(0), True, 0, False)

            ' A zero handle means no matching window was found, which is graded as response A.
            If windowHwnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Lowercases both sides so the match ignores case. A window whose text lacks
            ' var_monthstyle gets the same response A as a missing window.
            If dialogBoxTool.GetText(windowHwnd).ToLower.Contains(AuResources.GetStringValue("var_monthstyle").ToLower) = False Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response B marks the case where the right window is open but the named option is not
            ' checked.
            If dialogBoxTool.isCheckedPrintWorkingDays(windowHwnd, AuResources.GetStringValue("var_checkoption_name")) = False Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the window exists, its text has the month style and the option is
            ' checked.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_Test_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Undoes the setup in order: unchecks the dialog option, restores user parameters, deletes the
    ''' view, restores registry values, then runs FinalTasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim re As AssignedUnit.ReadyState
            re = My.Component.TestComplete.CommonTasks()
            If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks is not Ok, registry values are still restored for every state
                ' except ShowDialogAndWaitForManualAction.
                If re.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return re
            End If

            ' Runs while the dialog may still be open, before the other restore steps, so the
            ' option is reset in the same window that Test graded.
            UncheckOption()

            My.Component.TestComplete.RestoreParamUser(userParams)
            ' Deletes the view from the default calendar found through the MAPI namespace, not
            ' from the active explorer's folder, so this step does not depend on which folder is
            ' shown now.
            jalralorManager.deleteJalralorView(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Global.Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            My.Component.TestComplete.RestoreRegistryValues(userParams)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6306_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Autres fonctions"
    ''' <summary>
    ''' Repeats Test's window lookup and month-style check. It does nothing when the window is
    ''' absent or its text lacks var_monthstyle, so only the graded dialog's option is unchecked.
    ''' </summary>
    Private Sub UncheckOption()
        Dim windowHwnd As IntPtr

        windowHwnd = dialogBoxTool.getHwndWindow(AuResources.GetStringValue("var_dialogboxnames").Split(";"c)(0), True, 0, False)

        If windowHwnd.ToInt32 = 0 Then
            Return
        Else
            If dialogBoxTool.GetText(windowHwnd).ToLower.Contains(AuResources.GetStringValue("var_monthstyle").ToLower) = True Then
                dialogBoxTool.UncheckPrintWorkingDays(windowHwnd, AuResources.GetStringValue("var_checkoption_name"))
            End If
        End If

    End Sub
#End Region

End Class
