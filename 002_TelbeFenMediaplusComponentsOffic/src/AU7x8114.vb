' Grades an Outlook calendar exercise in which the learner must end in month view with the 15th of
' next month selected. Each overridden phase runs its My.Component helper checks in a fixed order
' and hands back the first ReadyState that is not Ok. It calls the base implementation only when
' every check passes. Fields carry state between phases: userParameters is saved in PreInit and
' restored in TestComplete. initViewName is recorded in InitComplete and compared during Test, and
' Test sets dateToFind before its three private checks read it.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Friend Class AU7x8114
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers stamped on the WindowsApplicationException that each phase or check builds
    ''' when it wraps an unexpected exception, one value per method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8114_PreInit_Error = 74541758
        AU7x8114_Init_Error = 74541759
        AU7x8114_InitComplete_Error = 74541760
        AU7x8114_PreTest_Error = 74541761
        AU7x8114_Test_Error = 74541762
        AU7x8114_TestComplete_Error = 74541763
        AU7x8114_isCorrectCalendarView_Error = 74541755
        AU7x8114_isMonthViewMode_Error = 74541756
        AU7x8114_isCorrectDate_Error = 74541757
    End Enum

#Region "Vars"
    ''' <summary>
    ''' Shared by PreInit, which saves the registry and user settings into it, and TestComplete,
    ''' which restores from it; the same instance must survive between those phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    Private common As New AssignedUnits.Tools.Common
    Private dialogBox As New AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Set at the start of Test and read by isCorrectDate and isMonthViewMode, so those checks are
    ''' only meaningful after Test has assigned it.
    ''' </summary>
    Private dateToFind As Date
    ''' <summary>
    ''' Holds the name of the view applied in InitComplete; isCorrectCalendarView fails if the
    ''' current view name differs, so a learner who switches to another named view scores zero.
    ''' </summary>
    Private initViewName As String

#End Region 'Vars

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base Paths as the more specific Component.Paths type so callers get the typed
    ''' object without casting; the setter writes straight through to the base property.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get

        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region 'Properties

#Region "Overrides"

    ''' <summary>
    ''' Runs the readiness checks in sequence and stops at the first one that is not Ok, returning
    ''' that state unchanged. Registry values are saved before CommonTasks so TestComplete can
    ''' restore them later. The calendar window is opened maximized before FinalTasks.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '**VERIFICATION DE LA VALIDITER DE L'UA**  
            Dim ready As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state is returned to the caller rather than thrown, so the unit reports why
            ' it cannot start without raising an error.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**VERIFICATION DE LA VALIDITER DE L'UA**  

            '**VERIFICATION DE PRESENCE D'UNE APPLICATION JALRALOR CORRECTE (OU APPLICATION sansa CHECK)**
            ready = My.Component.PreInit.IsValidApplication()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**VERIFICATION DE PRESENCE D'UNE APPLICATION JALRALOR CORRECTE (OU APPLICATION sande CHECK)**

            '**VERIFICATION DE LA PRESENCE D'UNE BOITE DE DIALOGUE MODALE**
            ready = My.Component.PreInit.IsDialogBoxClosed()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**VERIFICATION DE LA PRESENCE D'UNE BOITE DE DIALOGUE MODALE**

            '**REGISTRY**
            My.Component.PreInit.SaveRegistryValues(userParameters)
            '**/REGISTRY**

            '**PRE INIT COMMON TASKS**  
            ready = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**/PRE INIT COMMON TASKS** 
            ' This function must be placed under the SaveRegistryValues and ApplyRegistryValues
            ready = My.Component.PreInit.isCorrectAccount()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            ' Saved into the same userParameters instance that TestComplete later passes to
            ' RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Brings up an explorer on the default Calendar folder, maximized, so the later phases
            ' that read ActiveExplorer find a calendar window.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized)

            '**FINAL TASKS**  
            ready = My.Component.PreInit.FinalTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If
            '**/FINAL TASKS** 
        Catch ex As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException pass through unchanged after
            ' closing the trace, keeping the error number set where they were raised.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and the original as
            ' inner exception, traced, then thrown.
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_PreInit_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw theEX
        End Try
        ' Reached only when every check returned Ok; the base PreInit then supplies the final
        ' state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'function AssignedUnitModel.PreInit
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' After CommonTasks succeeds, re-displays whatever folder the active explorer currently shows,
    ''' then runs FinalTasks; a non-Ok CommonTasks result returns early.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            '**COMMON TASKS**  
            Dim ready As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If
            '**/ COMMON TASKS**  
            Dim folderInfo As New Client.Plugin.Base.Component.FolderInfos()
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.Workingfolder


            ' Reads ActiveExplorer, which relies on PreInit having opened an explorer; with no
            ' explorer this call fails and is wrapped as the Init error.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            '**FINAL TASKS**  
            My.Component.Init.FinalTasks()
            '**/FINAL TASKS** 

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_Init_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw theEX

        Finally

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'function AssignedUnitModel.Init
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts the calendar into a known starting state: the JALRALOR calendar view sorted by day, day
    ''' mode, positioned on today. It then records the view name for the Test phase.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '**COMMON TASKS**  
            Dim ready As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
            '**/ COMMON TASKS**  

            jalralorManager.applyFolderView("JALRALOR",
                       My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder,
                       Tools.JalralorFolderManager.viewType.calendarView,
                       Tools.JalralorFolderManager.sort.byDay,
                       False)

            ' DailyView is only executed when it is not already pressed, so the ribbon ends in day
            ' mode whichever mode it started in.
            If Not My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("DailyView") Then
                My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.ExecuteMso("DailyView")
            End If

            ' Starting on today means the learner has to navigate forward to next month's 15th for
            ' the date check to pass.
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.GoToDate(Today())

            ' Recorded after the JALRALOR view is applied. isCorrectCalendarView requires this
            ' same view name at test time.
            initViewName = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name

            '**FINAL TASKS**  
            ready = My.Component.InitComplete.FinalTasks(True)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
            '**/FINAL TASKS** 

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_InitComplete_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw theEX
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'function AssignedUnitModel.InitComplete
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Confirms common readiness and that an explorer exists, then activates the application before
    ''' FinalTasks; each check returns its state early if not Ok.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '**PRE TEST COMMON TASKS**  
            Dim ready As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**/ PRE TEST COMMON TASKS**  
            ready = My.Component.PreTest.hasExplorer()

            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            ' Done only after hasExplorer succeeds, so activation happens with a window present.
            My.Component.ApplicationManager.Activate(False)
            '**FINAL TASKS**  
            ready = My.Component.PreTest.FinalTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            '**/FINAL TASKS** 
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_PreTest_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw theEX
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'function AssignedUnitModel.PreTest
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the learner's final calendar state. A failed check sets Score to 0 and a message but
    ''' still returns an Ok ReadyState: a wrong answer is a result, not an error. Checks run as
    ''' view, then date, then month mode, and the first failure decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Only Year and Month of the shifted date are used, so the target is always the 15th
            ' at midnight of next month. If today is the 31st and next month has 30 days,
            ' AddMonths clamps the day, but Year and Month are still next month's. In December the
            ' year rolls over to January of the next year.
            dateToFind = New Date(Today().AddMonths(1).Year,
                                Today().AddMonths(1).Month,
                                15,
                                0,
                                0,
                                0)
            ' Must run first: isCorrectDate casts the current view to CalendarView and relies on
            ' this check having confirmed that type.
            If Not isCorrectCalendarView() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            If Not isCorrectDate() Then
                result.Score = 0
                ' The #1 placeholder in the resource text is replaced by the target date in short
                ' format, so the message names the date the learner should have selected.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", dateToFind.ToShortDateString)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not isMonthViewMode() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is reached only when all three checks pass.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_Test_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw theEX
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        'function AssignedUnitModel.Test
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise setup: restores user parameters, deletes the JALRALOR view from the
    ''' default calendar, restores registry values, then runs FinalTasks with the typed Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '**COMMON TASKS**  
            Dim ready As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, the registry is still restored unless the state asks to
                ' wait for a manual action. In that case restoring is skipped and the state is
                ' returned as is.
                If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return ready
            End If
            '**/ COMMON TASKS**  
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' The view is removed from the default Calendar folder rather than the current folder,
            ' so cleanup still works if the learner navigated elsewhere.
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            '**FINAL TASKS**  
            ready = My.Component.TestComplete.FinalTasks(Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ready
            End If
            '**/FINAL TASKS** 
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_TestComplete_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw theEX
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'function AssignedUnitModel.TestComplete
        Return MyBase.TestComplete()

    End Function

#End Region 'Overrides

#Region "Privates methods"

    ''' <summary>
    ''' Passes only when three conditions hold. The explorer shows a folder whose path contains the
    ''' default calendar's path, compared case-insensitively. That folder's current view is a
    ''' CalendarView. The view's name equals initViewName.
    ''' </summary>
    Private Function isCorrectCalendarView() As Boolean
        Dim defaultCalendarFolder As OutlookInterop.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectCalendarView")
        Try
            defaultCalendarFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)
            ' Because Contains is used, a subfolder of the default calendar also matches; a null
            ' current folder fails before FolderPath is touched.
            If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder Is Nothing OrElse Not My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower.Contains(defaultCalendarFolder.FolderPath.ToLower) Then
                Return False
            End If
            If Not TypeOf My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView Is OutlookInterop.CalendarView Then
                Return False
            End If
            ' Compares against the name captured in InitComplete, so this check depends on
            ' InitComplete having run.
            If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.Name <> initViewName Then
                Return False
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
            Throw
        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectCalendarView de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_isCorrectCalendarView_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
            Throw theEX
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
        Return True
    End Function

    ''' <summary>
    ''' Decides whether the learner selected the target date. If either selected time reads as 1
    ''' January 4501, the date is read from a new appointment Outlook creates for the selection.
    ''' Otherwise the selected start and end times are compared directly.
    ''' </summary>
    Private Function isCorrectDate() As Boolean
        Dim calendarView As OutlookInterop.CalendarView
        Dim tmpInspector As OutlookInterop.Inspector = Nothing
        Dim issueInspectors As New List(Of OutlookInterop.Inspector)
        Dim newAppoint As OutlookInterop.AppointmentItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectDate")

        Try
            ' Assigned without an explicit cast; Test calls isCorrectCalendarView first, which has
            ' already confirmed the view is a CalendarView.
            calendarView = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView

            ' Or evaluates both sides, so a match on either the start or the end sends control to
            ' the appointment-based path.
            If calendarView.SelectedStartTime.ToShortDateString = (New Date(4501, 1, 1)).ToShortDateString Or
            calendarView.SelectedEndTime.ToShortDateString = (New Date(4501, 1, 1)).ToShortDateString Then

                ' Each appointment inspector already open gets a JALRALOR user property. This
                ' lets the new appointment be told apart as the only open one with no user
                ' properties.
                For Each tmpInspector In My.Component.ApplicationManager.Application.Inspectors
                    If TypeOf tmpInspector.CurrentItem Is OutlookInterop.AppointmentItem AndAlso
                    common.isInspectorOpened(tmpInspector) Then
                        issueInspectors.Add(tmpInspector)
                        CType(tmpInspector.CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
                    End If
                Next
                Dim timeNewAppoint, timeNewAppointE As Date
                Try
                ' Outlook opens a draft appointment for the current selection; the one-second
                ' pause gives its inspector time to appear in the Inspectors collection.
                My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("NewAppointment")
                System.Threading.Thread.Sleep(1000)
                For Each tmpInspector In My.Component.ApplicationManager.Application.Inspectors
                    ' The draft is the first open appointment inspector with no user properties,
                    ' since every inspector open beforehand was tagged with JALRALOR.
                    If TypeOf tmpInspector.CurrentItem Is OutlookInterop.AppointmentItem AndAlso
                    common.isInspectorOpened(tmpInspector) AndAlso
                    CType(tmpInspector.CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Count = 0 Then
                        newAppoint = CType(tmpInspector.CurrentItem, OutlookInterop.AppointmentItem)
                        Exit For
                    End If
                Next

                timeNewAppoint = newAppoint.Start
                timeNewAppointE = newAppoint.End
                Finally
                ' The Finally block runs even if the lookup throws, so the draft is discarded and
                ' every temporary JALRALOR tag is removed either way.
                If newAppoint IsNot Nothing Then newAppoint.Close(OutlookInterop.OlInspectorClose.olDiscard)

                For index As Integer = 0 To issueInspectors.Count - 1
                    ' Each inspector added to issueInspectors received exactly one JALRALOR
                    ' property above, so deleting by that name leaves its items as they were.
                    CType(issueInspectors.Item(index).CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Item("JALRALOR").Delete()
                Next
                End Try

                ' Both the draft's start and end must fall on the target date; an appointment
                ' ending after midnight on the 16th fails.
                If timeNewAppoint.ToShortDateString <> dateToFind.ToShortDateString Or timeNewAppointE.ToShortDateString <> dateToFind.ToShortDateString Then
                    Return False
                Else
                    Return True
                End If


            ElseIf calendarView.SelectedStartTime.ToShortDateString <> dateToFind.ToShortDateString And
                calendarView.SelectedEndTime.ToShortDateString <> dateToFind.AddDays(1).ToShortDateString Then
                ' Fails only when the start date differs from the target and the end date differs
                ' from the day after; one match is enough. For a target of the 15th, a selection
                ' from the 15th at 00:00 to the 16th at 00:00 passes. A selection from the 14th to
                ' the 15th fails, since neither side matches.
                Return False
            Else
                Return True
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDate")
            Throw

        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectDate de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_isCorrectDate_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDate")
            Throw theEX
        End Try

    End Function

    ''' <summary>
    ''' Converter handed to List.ConvertAll in isMonthViewMode so displayed dates compare in the
    ''' same short-date format as dateToFind.
    ''' </summary>
    Private Function dateToString(ByVal dateElem As Date) As String
        Return dateElem.ToShortDateString
    End Function

    ''' <summary>
    ''' Accepts month view in three ways, tried in order. The first is the view's CalendarViewMode.
    ''' The second is the pressed state of the MonthlyView ribbon control. The last is the displayed
    ''' date range, which must span more than seven days and include the target date.
    ''' </summary>
    Private Function isMonthViewMode() As Boolean
        Dim enuDays As New List(Of Date)
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".isMonthViewMode")
        Trace.Indent()
        Try
            Dim calendarView As OutlookInterop.CalendarView = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView
            ' Pauses a second before reading the view mode so a recent view switch has time to
            ' settle.
            System.Threading.Thread.Sleep(1000)
            If calendarView.CalendarViewMode = OutlookInterop.OlCalendarViewMode.olCalendarViewMonth Then
                Return True
            End If
            Try
                ' Any exception from GetPressedMso is swallowed so the date-range fallback below
                ' still runs.
                If My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("MonthlyView") Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            ' DisplayedDates comes back as an array of dates and is cast to Date() to fill the
            ' list.
            enuDays.AddRange(CType(calendarView.DisplayedDates, Date()))
            Dim strDates As List(Of String) = enuDays.ConvertAll(Of String)(AddressOf dateToString)
            ' Seven or fewer dates means a day or week layout, which counts as not month view. A
            ' two-week range showing 14 dates gets past this test.
            If strDates.Count <= 7 Then
                Return False
            End If
            ' The target must be among the displayed dates; a month-like range showing a different
            ' month fails here.
            If Not strDates.Contains(dateToFind.ToShortDateString) Then
                Return False
            End If

            Return True

        Catch ex As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim theEX As New WindowsApplicationException("Une erreur est survenue durant la phase du isMonthViewMode de la classe : " & Me.GetType.ToString, ex)
            theEX.ErrorNumber = enuExceptionNumber.AU7x8114_isMonthViewMode_Error
            Trace.TraceError("Error : " & theEX.ToString)
            Throw theEX
        Finally
            ' Unindent and the closing trace line run on every exit, including the early returns
            ' and rethrown exceptions.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".isMonthViewMode")
        End Try

    End Function

#End Region 'Private methods

End Class
