' Runs one Outlook exercise step as an assigned unit: it prepares Outlook, then checks whether the
' user has selected a calendar appointment carrying the JALRALOR user property and has chosen the
' memo style in a print pane. The phases PreInit, Init, PreTest, Test and TestComplete each run
' their steps in order, return the first ReadyState that is not Ok, and call the matching base
' method only when every step succeeds. userParameters is filled in PreInit and handed back in
' TestComplete, so the same instance must live across phases. Within Test, IsAppointmentSelected
' must run before isMemoSelected, because it stores the appointment's inspector in itemInspector.
' Each phase rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
''' <summary>
''' Each overridden phase ends with a call to the same phase in AssignedUnitModel, and that call is
''' reached only after every local step has returned Ok.
''' </summary>
Class AU7x8305
    Inherits AssignedUnitModel
#Region "Attributes"
    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this instance in PreInit, and TestComplete passes
    ''' the same instance to the matching restore calls, so it must not be replaced between phases.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete the test item and remove the view from the default
    ''' calendar.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    ''' <summary>
    ''' Window-handle helper, used to find and close the print dialog and to locate the print pane
    ''' windows.
    ''' </summary>
    Private dialogBox As New DialogBox
    ''' <summary>
    ''' Passed to getItemFromId in TestComplete, together with the Drafts folder's store ID, to find
    ''' the item handed to deleteCompleteItem.
    ''' </summary>
    Private entryId As String = String.Empty
    ''' <summary>
    ''' Stays Nothing until IsAppointmentSelected finds a tagged appointment and stores its
    ''' inspector here through a late-bound call. It is typed Object and is cast to Inspector only
    ''' when it is probed or inspected.
    ''' </summary>
    Private itemInspector As Object = Nothing
#End Region

#Region "Public Properties"

    Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Private properties"
    ''' <summary>
    ''' Overloads hides the base property, but both accessors delegate to MyBase, so reads and
    ''' writes here and in the base class share one value.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Do general init tasks
    ''' </summary>
    ''' <returns>ReadyState structure</returns>
    Overrides Function PreInit() As ReadyState
        ' Resources are initialised first because later steps read them. The application, dialog
        ' and printer checks then run before any Outlook window is changed.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim readyState As ReadyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            ' Values saved here are restored in TestComplete. If a later check in PreInit fails,
            ' the method returns before any restore call is made.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            readyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            ' Receives the process name from the unit's resources and the current Paths, so Paths
            ' must already be set when PreInit runs.
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the default Calendar in a maximized explorer, so the user starts in the
            ' calendar view that IsAppointmentSelected later requires.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized)

            ' When FinalTasks returns Ok, control leaves the Try block and MyBase.PreInit supplies
            ' the phase result.
            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If


        Catch errorEx As WindowsApplicationException
            ' Throw without an argument keeps the original stack trace and error number. Every
            ' other exception is wrapped, logged and given this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return (MyBase.PreInit())

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Override init function
    ''' Do init tasks
    ''' </summary>
    ''' <returns>ReadyState structure</returns>
    Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' Later steps run only when CommonTasks returns Ok. Otherwise its ReadyState is
            ' returned unchanged.
            Dim readyState As ReadyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyState
            End If

            Dim sourceandDestpath As New FolderInfos
            sourceandDestpath.SourceFolder = Paths.SourceFilePath
            sourceandDestpath.DestinationFolder = Paths.Workingfolder

            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)


            My.Component.Init.FinalTasks()
        Catch errorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return (MyBase.Init())
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Override pretest function
    ''' </summary>
    ''' <returns>ReadyState structure</returns>
    Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            ' The printer is checked again before each test, not only in PreInit, so a printer
            ' removed between phases still stops the test.
            Dim readyState As ReadyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> EnuReadyState.Ok Then

                Return readyState
            End If

            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            ' hasExplorer runs before Activate and the calendar check, because both of those use
            ' the Outlook Application and its explorer.
            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Checks the default Calendar for an item matching the JALRALOR tag before the test
            ' runs. The folder is looked up fresh through the MAPI namespace on each call.
            readyState = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar), False)
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If


            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return readyState
            End If
        Catch errorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return (MyBase.PreTest())
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Override test function
    ''' In this function you could do the test
    ''' To give the result to the student just add your result into the parameter result
    ''' </summary>
    ''' <param name="result">Object used to send the result of your test to the client</param>
    ''' <returns>ReadyState structure</returns>
    Overrides Function Test(ByRef result As Result) As ReadyState
        ' result is replaced with a new Result, so the caller never sees values left from an
        ' earlier run. A failed exercise still returns an Ok ReadyState: the outcome is carried
        ' only by Score and Message.
        Dim message As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New Result

        Try
            ' Example outcomes: no tagged appointment selected gives Score 0 with
            ' Html_Response_SRF; a tagged appointment but no memo style gives 0 with
            ' Html_Response_A; both give 100 with HtmlWellDone. This check must run first, because
            ' it sets itemInspector for isMemoSelected.
            If Not Me.IsAppointmentSelected() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            If Not Me.isMemoSelected() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch errorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        Return New ReadyState(EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Override Testcomplete function
    ''' </summary>
    ''' <returns>ReadyState structure</returns>
    Overrides Function TestComplete() As ReadyState
        Dim readyState As ReadyState
        Dim testAppointment As OutlookInterop.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' Closes a print dialog left open by the user. It is found by its resource caption and
            ' the standard Windows dialog class "#32770", and a zero handle means none was found.
            Dim hwnd As New IntPtr(0)
            hwnd = dialogBox.findHwndWindow(Resources.GetStringValue("var_print_paneName"), "#32770")
            If hwnd.ToInt32 <> 0 Then
                dialogBox.closeWindow(hwnd)
            End If

            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> EnuReadyState.Ok Then
                ' When CommonTasks asks to show a dialog and wait for manual action, the registry
                ' values are not restored here, and the state is returned unchanged.
                If readyState.ReadyState <> EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)

                End If
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Close the tagged jalralor item
            testAppointment = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)
            If testAppointment IsNot Nothing Then
                testAppointment.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            ' The item is looked up in the Drafts folder's store by entryId. The view is then
            ' removed from the default calendar.
            testAppointment = common.getItemFromId(Me.entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID)

            jalralorManager.deleteCompleteItem(testAppointment, "JALRALORAppointment305")
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar))

            ' Registry values are restored only after the Outlook cleanup, just before FinalTasks
            ' receives Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Final Tasks
            readyState = My.Component.TestComplete.FinalTasks(Me.Paths)
            If readyState.ReadyState <> EnuReadyState.Ok Then
                Return readyState
            End If


        Catch errorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return (MyBase.TestComplete())
    End Function
#End Region

#Region "Specific private Functions"
    ''' <summary>
    ''' Cette fonction renvoie si le rendez vous est selectionne ou non 
    ''' </summary>
    Private Function IsAppointmentSelected() As Boolean
        ' Three conditions must all hold: the active explorer shows the default calendar,
        ' something is selected, and one selected item is an appointment with the JALRALOR
        ' property. For example, an explorer showing the Inbox returns False even if an
        ' appointment is selected.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsAppointmentSelected")
        Try
            'Check if views id on the agenda 
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower() <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar).FolderPath.ToLower() Then
                Return False
            End If

            If My.Component.ApplicationManager.Application.ActiveExplorer().Selection.Count = 0 Then
                Return False
            End If

            ' Outlook's Selection collection is 1-based. The first selected appointment that has a
            ' JALRALOR user property wins, and any other selected items are ignored.
            For index As Integer = 1 To My.Component.ApplicationManager.Application.ActiveExplorer().Selection.Count
                If (TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer().Selection(index)) Is OutlookInterop.AppointmentItem) AndAlso (DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(index), OutlookInterop.AppointmentItem).UserProperties("JALRALOR") IsNot Nothing) Then
                    ' Keeps the inspector of the matching appointment, so isMemoSelected can also
                    ' check a print pane opened from that appointment's own window.
                    itemInspector = My.Component.ApplicationManager.Application.ActiveExplorer().Selection(index).getinspector
                    Return True
                End If

            Next

        Catch errorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsAppointmentSelected")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue dans la fonction IsAppointmentSelected de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8305_IsAppointmentSelected_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsAppointmentSelected")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsAppointmentSelected")
        ' Reached when the selection holds no tagged appointment, for example when only mail items
        ' are selected.
        Return False
    End Function
    ''' <summary>
    '''Fonction permettant de savoir si un memo est coché dans la fenetre de confirmation d'impression
    ''' </summary>
    ''' <returns>true or false</returns>
    Private Function IsMemoSelectedFromObject(ByVal item As Object) As Boolean
        ' Any object that is not an Explorer is cast to Inspector. The top-level window is found
        ' by its caption and window class, then the code descends through the FullpageUIHost and
        ' NetUIHWND child windows to reach the accessible print pane. Any exception is traced and
        ' leaves the Boolean default, so the method returns False.
        Dim uiManagerTest As New UIManager
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsMemoSelected")
        Try
            Dim hwndParent As IntPtr
            If TypeOf (item) Is OutlookInterop.Explorer Then
                hwndParent = dialogBox.findHwndWindow(CType(item, OutlookInterop.Explorer).Caption, "rctrl_renwnd32")
            Else
                hwndParent = dialogBox.findHwndWindow(CType(item, OutlookInterop.Inspector).Caption, "rctrl_renwnd32")
            End If
            Dim hwnd = dialogBox.getHwndWindow(String.Empty, "FullpageUIHost", False, hwndParent.ToInt32)
            hwnd = dialogBox.getHwndWindow(String.Empty, "NetUIHWND", False, hwnd.ToInt32)
            Dim accMemo As Accessibility.IAccessible = uiManagerTest.getAccPrintPane(hwnd)
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsMemoSelected")

            Return uiManagerTest.isMemoPrintSelected(accMemo)
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsMemoSelected")
        Finally
            uiManagerTest = Nothing
        End Try
    End Function
    Private Function isMemoSelected() As Boolean
        Dim explorerIsMemoSelected As Boolean = False
        Dim inspectorMemoSelected As Boolean = False

        ' The explorer is always checked. The inspector is checked only if one was captured and is
        ' still open, and the result is True when either pane has the memo style selected.
        explorerIsMemoSelected = IsMemoSelectedFromObject(My.Component.ApplicationManager.Application.ActiveExplorer())
        ' AndAlso skips the probe when no inspector was captured, so isItemInspectorOpened never
        ' casts Nothing.
        If itemInspector IsNot Nothing AndAlso isItemInspectorOpened() Then
            inspectorMemoSelected = IsMemoSelectedFromObject(itemInspector)
        End If

        ' Example: the explorer pane shows another style but the appointment window's pane has
        ' memo selected, so the result is True.
        If Not explorerIsMemoSelected And Not inspectorMemoSelected Then
            Return False
        End If
        Return True
    End Function
    'Check if has to be tested depending on whether the inspector is closed
    Private Function isItemInspectorOpened() As Boolean
        Try
            ' Reading WindowState only probes the inspector. If its window has been closed, the
            ' COM call throws and the method returns False, and the value read is ignored.
            Dim temp As Long = CType(itemInspector, OutlookInterop.Inspector).WindowState
        Catch
            Return False
        End Try

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Each phase's catch block sets its own value as ErrorNumber, so a logged error shows which
    ''' phase or check failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8305_PreInit_Error = 74541930
        AU7x8305_Init_Error = 74541931
        AU7x8305_InitComplete_Error = 74541932
        AU7x8305_PreTest_Error = 74541933
        AU7x8305_Test_Error = 74541934
        AU7x8305_TestComplete_Error = 74541935
        AU7x8305_IsAppointmentSelected_Error = 74541936
    End Enum

End Class
