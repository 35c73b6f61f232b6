' Drives an Outlook calendar scenario through the plugin lifecycle. PreInit checks the
' application, dialogs and account, saves registry values and user parameters, and shows the
' calendar maximized. InitComplete applies the JALRALOR calendar view in day mode on today and
' records that view's name. PreTest requires an explorer and activates Outlook, and TestComplete
' undoes the setup. savedUserParameters is filled in PreInit and read back in TestComplete, and
' initViewName set in InitComplete is what isCorrectCalendarView compares against, so the phases
' must run in that order. The private checks read the active explorer's calendar view to judge the
' shown folder, view mode and date.
Imports System.Threading
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component


Friend Class AU7x6113
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per method. Only the first has an explicit
    ''' value; the rest count up by one, so Init_Error is 42506537 and isCorrectDate_Error is
    ''' 42506544.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6113_PreInit_Error = 42506536
        AU7x6113_Init_Error
        AU7x6113_InitComplete_Error
        AU7x6113_PreTest_Error
        AU7x6113_Test_Error
        AU7x6113_TestComplete_Error
        AU7x6113_isCorrectCalendarView_Error
        AU7x6113_isMonthViewMode_Error
        AU7x6113_isCorrectDate_Error
    End Enum
#End Region

#Region "attributes"
    ''' <summary>
    ''' Shared between PreInit, which fills it with registry values and user parameters, and
    ''' TestComplete, which restores both from it.
    ''' </summary>
    Dim savedUserParameters As New Tools.UserParameters
    Dim jalralorManager As New Tools.JalralorFolderManager
    Dim commonTools As New Tools.Common
    Dim dialogBoxTool As New Tools.DialogBox
    ''' <summary>
    ''' Target date compared by isCorrectDate and isMonthViewMode; every comparison uses
    ''' ToShortDateString, so only the day matters and the time of day is ignored.
    ''' </summary>
    Dim dateToFind As Date 'Date a vérifier
    ''' <summary>
    ''' Name of the calendar view current at the end of InitComplete; isCorrectCalendarView fails
    ''' when the active view's name differs from it.
    ''' </summary>
    Dim initViewName As String
#End Region

#Region "properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Re-types the base Paths as this component's Paths type; DirectCast throws
    ''' InvalidCastException if the base holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(MyBase.Paths, Paths)
        End Get
        Set(ByVal value As Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "methods"
    ''' <summary>
    ''' Runs the preliminary checks in sequence and returns the first ReadyState that is not Ok, so
    ''' later steps, including saving state and opening the calendar, are skipped once a check
    ''' fails.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        'Verify basic Elements
        Try
            Dim myReadyState As ReadyState
            myReadyState = My.Component.PreInit.initAU(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState
            myReadyState = My.Component.PreInit.IsValidApplication()
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState
            myReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState
            ' Registry values are saved before CommonTasks runs, so TestComplete can restore the
            ' values as they were before this scenario changed anything.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            myReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState
            myReadyState = My.Component.PreInit.isCorrectAccount()
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            ' Opens the default calendar folder maximized; Init and InitComplete then work on
            ' ActiveExplorer.CurrentFolder, which is this calendar.
            commonTools.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)
            myReadyState = My.Component.PreInit.FinalTasks()
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_PreInit_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Dim owaFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim workingFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim myReadyState As ReadyState
            myReadyState = My.Component.Init.CommonTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return myReadyState
            End If

            workingFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            workingFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            workingFolderInfos.DestinationFolder = Me.Paths.Workingfolder

            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_Init_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw WinAppEx
        Finally
            workingFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim currentCalendarView As CalendarView = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            Dim myReadyState As ReadyState
            myReadyState = My.Component.InitComplete.CommonTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return myReadyState
            End If
            ' The JALRALOR view is applied to the folder currently shown, and TestComplete deletes
            ' it from the default calendar folder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.calendarView, JalralorFolderManager.sort.byDay, False)
            ' DailyView is executed only when its button is not already pressed, so an active day
            ' view is left untouched.
            If My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("DailyView") = False Then
                My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("DailyView")
            End If
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.GoToDate(Today)
            ' Captured only after the JALRALOR view, the day view and today's date are applied, so
            ' isCorrectCalendarView compares against this exact view.
            initViewName = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name

            myReadyState = My.Component.InitComplete.FinalTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return myReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_InitComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim owaFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim myReadyState As ReadyState
            myReadyState = My.Component.PreTest.CommonTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState

            myReadyState = My.Component.PreTest.hasExplorer()
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return myReadyState

            My.Component.ApplicationManager.Activate(False)

            myReadyState = My.Component.PreTest.FinalTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_PreTest_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' When CommonTasks does not return Ok, the method returns that state right away and FinalTasks
    ''' is not reached.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim myReadyState As ReadyState = My.Component.TestComplete.CommonTasks
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On a non-Ready result, registry values are still restored unless the state is
                ' Failed. User parameters and the JALRALOR view are left as they are on this path.
                If myReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If
                Return myReadyState
            End If

            ' Full cleanup in order: user parameters, then the JALRALOR view on the default
            ' calendar, then registry values, and FinalTasks last.
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar))
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
            My.Component.TestComplete.FinalTasks(Me.Paths)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_TestComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Returns True only when all three checks pass: the current folder lies under the default
    ''' calendar folder, its view is a CalendarView, and that view still has the name recorded in
    ''' InitComplete.
    ''' </summary>
    Private Function isCorrectCalendarView() As Boolean
        Dim owaFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectCalendarView")
        Try
            owaFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar)
            ' The case-insensitive Contains also accepts subfolders, e.g. a path ending in
            ' "\Calendar\Team" passes when the default calendar path ends in "\Calendar".
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder Is Nothing OrElse Not My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower.Contains(owaFolder.FolderPath.ToLower()) Then
                Return False
            End If

            If Not (TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is CalendarView) Then
                Return False
            End If
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name <> initViewName Then
                Return False
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectCalendarView")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectCalendarView de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_isCorrectCalendarView_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectCalendarView")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectCalendarView")
        Return True
    End Function

    ''' <summary>
    ''' Checks that the date shown or selected in the calendar is dateToFind. With no selection, the
    ''' date is read from a temporary new appointment; otherwise the selected range is compared.
    ''' </summary>
    Private Function isCorrectDate() As Boolean
        Dim currentItem As Inspector = Nothing
        ' Remembers every inspector tagged below so the Finally block can remove the tag from each
        ' of them.
        Dim listOpenedObjects As New List(Of Inspector)
        Dim outlookItem As AppointmentItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectDate")
        Try
            Dim currentCalendarView As CalendarView
            currentCalendarView = DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, CalendarView)

            'verifie que rien n'est selectioné
            Dim defaultDate As Date = New Date(4501, 1, 1) 'Date trouvé dans .ext (not nothing)
            ' 4501-01-01 is the date Outlook reports when no time slot is selected; because
            ' comparison is by short date string, either bound matching that day leads to the
            ' appointment path.
            If currentCalendarView.SelectedStartTime.ToShortDateString = defaultDate.ToShortDateString() Or currentCalendarView.SelectedEndTime.ToShortDateString = defaultDate.ToShortDateString Then
                ' Every appointment inspector already open gets a "JALRALOR" user property, so the
                ' one opened next is the only one with UserProperties.Count = 0. This tagging must
                ' happen before ExecuteMso("NewAppointment").
                For Each currentItem In My.Component.ApplicationManager.Application.Inspectors
                    If (TypeOf currentItem.CurrentItem Is AppointmentItem) AndAlso commonTools.isInspectorOpened(currentItem) Then
                        listOpenedObjects.Add(currentItem)
                        DirectCast(currentItem.CurrentItem, AppointmentItem).UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
                    End If
                Next
                Dim startDate, endDate As Date
                Try
                ' Execute Event new AppointmentItem
                My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("NewAppointment")
                ' The search below relies on the inspector opened by NewAppointment being in the
                ' Inspectors collection after this one-second wait.
                Thread.Sleep(1000)
                For Each currentItem In My.Component.ApplicationManager.Application.Inspectors
                    ' The new appointment is recognized as the open appointment inspector with no
                    ' user property, because every earlier one carries the JALRALOR tag.
                    If (TypeOf currentItem.CurrentItem Is AppointmentItem) AndAlso commonTools.isInspectorOpened(currentItem) AndAlso DirectCast(currentItem.CurrentItem, AppointmentItem).UserProperties.Count = 0 Then
                        outlookItem = DirectCast(currentItem.CurrentItem, AppointmentItem)
                        Exit For
                    End If
                Next
                startDate = outlookItem.Start
                endDate = outlookItem.End
                Finally
                If outlookItem IsNot Nothing Then outlookItem.Close(OlInspectorClose.olDiscard)
                For index As Integer = 0 To listOpenedObjects.Count - 1
                    DirectCast(listOpenedObjects.Item(index).CurrentItem, AppointmentItem).UserProperties.Item("JALRALOR").Delete()
                Next
                End Try
                ' The new appointment's start and end must both fall on dateToFind; a mismatch on
                ' either returns False.
                If startDate.ToShortDateString <> Me.dateToFind.ToShortDateString() Or endDate.ToShortDateString <> Me.dateToFind.ToShortDateString() Then
                    Return False
                End If
                Return True
            End If

            ' For a selection, the start is compared with dateToFind and the end with the
            ' following day, matching a whole-day selection that ends at midnight; with And, False
            ' is returned only when both differ.
            If currentCalendarView.SelectedStartTime.ToShortDateString() <> Me.dateToFind.ToShortDateString() And currentCalendarView.SelectedEndTime.ToShortDateString() <> Me.dateToFind.AddDays(1).ToShortDateString() Then
                Return False
            End If
            Return True

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDate")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectDate de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_isCorrectDate_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectDate")
            Throw WinAppEx
        End Try
    End Function

    Private Function dateToString(ByVal dateElem As Date) As String
        Return dateElem.ToShortDateString
    End Function

    ''' <summary>
    ''' Decides whether a month-style display containing dateToFind is shown: True at once if the
    ''' view mode is month or the MonthlyView button is pressed; otherwise more than seven displayed
    ''' dates, including dateToFind, are required.
    ''' </summary>
    Private Function isMonthViewMode() As Boolean
        Dim currentCalendarView As CalendarView
        Dim listDate As New List(Of Date)

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".isMonthViewMode")
        Trace.Indent()

        Try
            currentCalendarView = DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, CalendarView)
            ' The one-second pause comes before CalendarViewMode and the displayed dates are read.
            Thread.Sleep(1000)

            If (currentCalendarView.CalendarViewMode = OlCalendarViewMode.olCalendarViewMonth) Then
                Return True
            End If

            Try
                If My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("MonthlyView") Then
                    Return True
                End If
            Catch ex As Exception
                ' when display in single Day view the GetPressedMso("MonthlyView") return in exception 
            End Try
            ' DisplayedDates is cast to a Date array; the dates become short date strings, so the
            ' Contains check below ignores time of day.
            listDate.AddRange(DirectCast(currentCalendarView.DisplayedDates, Date()))
            Dim listDateString As List(Of String) = listDate.ConvertAll(Of String)(AddressOf Me.dateToString)
            ' Seven or fewer displayed dates means a day or week layout, so False; e.g. a
            ' five-week grid shows 35 dates and goes on to the date check.
            If listDateString.Count <= 7 Then
                Return False
            End If

            ' Even with more than seven dates shown, the month is wrong if dateToFind's day is not
            ' among them.
            If Not listDateString.Contains(Me.dateToFind.ToShortDateString()) Then
                Return False
            End If
            Return True
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isMonthViewMode de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU7x6113_isMonthViewMode_Error
            Trace.TraceError("Error : " & WinAppEx.ToString())
            Throw WinAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".isMonthViewMode")
        End Try
    End Function

#End Region

End Class
