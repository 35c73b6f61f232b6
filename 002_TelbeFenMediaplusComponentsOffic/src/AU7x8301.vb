' Grades one Outlook exercise: the user must create a calendar appointment for tomorrow at 14:00
' with the busy status "out of office", no reminder, and a subject equal to a resource string. The
' base model's phases run in order: PreInit records the start moment in dateInit, and later every
' appointment created after that moment counts as one the user made. PreTest checks that the
' calendar view named JALRALOR is active. Test scores 100 or 0. TestComplete deletes or discards
' the new appointments, removes that view and restores saved settings. GetListOfNewAppointment and
' the predicates share state through the fields currentAppointment, dateToFind and
' openedAppointments.
#Region " Imports "

Imports System
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
#End Region

'''<summary>
''' AU7x8301
'''</summary>
Friend Class AU7x8301
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers stored in ErrorNumber when an unexpected exception is wrapped, one per phase
    ''' plus one for GetListOfNewAppointment.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Une erreur est survenue durant la phase de pré - initialisation de la classe AU7x8301.PreInit
        ''' </summary>
        AU7x8301_PreInit_Error = 74541905

        ''' <summary>
        ''' Une erreur est survenue durant la phase d'initialisation de la classe AU7x8301.Init
        ''' </summary>
        AU7x8301_Init_Error = 74541906

        ''' <summary>
        ''' Une erreur est survenue durant la phase d'initialisation de la classe AU7x8301.InitComplete
        ''' </summary>
        AU7x8301_InitComplete_Error = 74541907

        ''' <summary>
        ''' Une erreur est survenue durant la phase de pré - test de la classe AU7x8301.PreTest
        ''' </summary>
        AU7x8301_PreTest_Error = 74541908

        ''' <summary>
        ''' Une erreur est survenue durant la phase de test de la classe AU7x8301.Test
        ''' </summary>
        AU7x8301_Test_Error = 74541909

        ''' <summary>
        ''' Une erreur est survenue durant la phase de post - test de la classe AU7x8301.TestComplete
        ''' </summary>
        AU7x8301_TestComplete_Error = 74541910

        ''' <summary>
        ''' Une erreur est survenue dans la fonction GetListOfNewAppointment de la classe AU7x8301
        ''' </summary>
        AU7x8301_GetListOfNewAppointment_Error = 74541911


    End Enum

#End Region

#Region " Fields "
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit; TestComplete gives it back to
    ''' RestoreParamUser and RestoreRegistryValues.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox
    ''' <summary>
    ''' Tomorrow at 14:00, set at the start of Test and read by findAppointment.
    ''' </summary>
    Private dateToFind As Date
    ''' <summary>
    ''' Set once in PreInit; GetListOfNewAppointment keeps only items whose CreationTime is later
    ''' than this.
    ''' </summary>
    Private dateInit As Date
    ''' <summary>
    ''' Holds the item that equalItem compares against, so it must be assigned before each
    ''' Exists(AddressOf equalItem) call.
    ''' </summary>
    Private currentAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
    ''' <summary>
    ''' Rebuilt by GetListOfNewAppointment at each use in Test and TestComplete; it is not kept in
    ''' step with Outlook between calls.
    ''' </summary>
    Private listAppointment As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)
    ''' <summary>
    ''' Reset on every GetListOfNewAppointment call to the new appointments found open in inspectors
    ''' by its first loop.
    ''' </summary>
    Private openedAppointments As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)
#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gives the base class's Paths value the Outlook component's Paths type; the getter's CType
    ''' fails if the base holds a value of another type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region " Functions / Subs "

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As ReadyState

        Dim state As ReadyState

        ' Runs the setup checks in order and stops at the first one whose state is not Ok,
        ' returning that state after closing the trace. Only when all checks pass is the base
        ' PreInit result returned.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            state = My.Component.PreInit.initAU(Me.Resources)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return state

            state = My.Component.PreInit.IsValidApplication()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return state

            state = My.Component.PreInit.IsDialogBoxClosed
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return state

            ' Registry values are saved before CommonTasks runs, so TestComplete can restore them
            ' from userParameters.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return state

            state = My.Component.PreInit.isCorrectAccount()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return state

            ' User parameters are captured only after the account check passes; RestoreParamUser
            ' in TestComplete uses this same object.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Opens the default calendar in a maximized explorer, the folder PreTest later checks.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Appointments created after this moment count as new.
            dateInit = Date.Now

            state = My.Component.PreInit.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the application type pass through unchanged, so their own
            ' error number is kept.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and logged before
            ' being thrown.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x8301_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As ReadyState

        Dim state As ReadyState

        ' Runs the shared init tasks. On success it shows the explorer's current folder and
        ' returns the base Init result; a non-Ok state from CommonTasks is returned as is.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            state = My.Component.Init.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If

            Dim folderInfo As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.Workingfolder
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x8301_Init_Error
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As ReadyState

        Dim state As ReadyState

        ' Each check returns its non-Ok state at once. The explorer checks read ActiveExplorer, so
        ' they come after hasExplorer and Activate.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            state = My.Component.PreTest.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return state

            state = My.Component.PreTest.hasExplorer()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return state

            My.Component.ApplicationManager.Activate(False)

            ' The active explorer must show a folder of appointment items before its view is
            ' checked.
            state = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return state

            ' The calendar view named JALRALOR must be the active view of the current folder.
            state = My.Component.PreTest.isCurrentViewActive("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewType.olCalendarView, My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return state

            state = My.Component.PreTest.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x8301_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim appointmentCreated As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

        ' Writes a fresh Result and returns Ok whether the exercise passed or failed. Failures of
        ' the exercise show up only as Score 0 and the message.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Built from tomorrow's year, month and day with the time set to 14:00:00; for today
            ' as day D it is day D+1 at 14:00.
            dateToFind = New Date(Date.Today.AddDays(1).Year, Date.Today.AddDays(1).Month, Date.Today.AddDays(1).Day, 14, 0, 0)

            ' Also refills openedAppointments, which the next steps depend on.
            listAppointment = GetListOfNewAppointment()

            ' No appointment created since PreInit means the user did nothing, which gets its own
            ' message.
            If (listAppointment.Count = 0) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF") 'Message de réponse HTML
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The first open new appointment is brought to the front before all open new
            ' appointments are saved.
            If openedAppointments.Count > 0 Then
                openedAppointments(0).GetInspector().Activate()
            End If

            ' Calls Save on every new appointment open in an inspector, so their edits are written
            ' before the search.
            openedAppointments.ForEach(AddressOf saveAppointment)

            ' Find returns the first appointment in list order that meets every criterion of
            ' findAppointment.
            appointmentCreated = listAppointment.Find(AddressOf findAppointment)

            If (appointmentCreated Is Nothing) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A") 'Message de réponse HTML
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' If the matching appointment is still open, its inspector is brought to the
                ' front.
                If (openedAppointments.Contains(appointmentCreated)) Then
                    appointmentCreated.GetInspector().Activate()
                End If
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8301_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState

        Dim state As ReadyState
        Dim appointmentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        ' Cleans up what the exercise created, in this order: settings, new appointments, open
        ' windows showing them, then the JALRALOR view, then registry values.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            state = My.Component.TestComplete.CommonTasks()

            ' When the shared tasks return ShowDialogAndWaitForManualAction, registry values are
            ' left unrestored; for any other non-Ok state they are restored before returning.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                If Not (state.ReadyState = ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            appointmentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)

            ' Taken before any deletion, so it names the appointments to remove.
            listAppointment = GetListOfNewAppointment()

            Dim i As Integer = 0

            ' The folder items are copied first, so deleting does not disturb the enumeration.
            Dim folderItems As New List(Of Object)
            For Each folderItem In appointmentFolder.Items
                folderItems.Add(folderItem)
            Next

            For Each oItem In folderItems
                ' i is the one-based position in the copied folder items and gives each deletion a
                ' distinct name, such as JALRALORDelAppointment3 for the third item.
                i = i + 1
                currentAppointment = oItem
                ' Membership is decided by equalItem, that is by CreationTime alone; an open
                ' inspector is closed with its changes discarded before the item is deleted.
                If listAppointment.Exists(AddressOf equalItem) Then
                    If common.isInspectorOpened(currentAppointment.GetInspector) Then
                        currentAppointment.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                    jalralorManager.deleteCompleteItem(currentAppointment, "JALRALORDelAppointment" + i.ToString())
                End If
            Next

            ' Recomputed after the deletions so it now covers new appointments still open in
            ' inspectors, including ones never saved to the folder.
            listAppointment = GetListOfNewAppointment()

            ' Walks the inspectors from last to first because closing an inspector removes it from
            ' the collection and would shift later indices.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim oInsp As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If (TypeOf oInsp.CurrentItem Is Microsoft.Office.Interop.Outlook.AppointmentItem) Then
                    currentAppointment = oInsp.CurrentItem
                    If listAppointment.Exists(AddressOf equalItem) Then
                        oInsp.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' Removes the JALRALOR view from the default calendar folder.
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' The final tasks' non-Ok state is returned; otherwise the base TestComplete result
            ' is.
            state = My.Component.TestComplete.FinalTasks(Paths)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return state

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x8301_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Builds the list of appointments created after dateInit in two passes: first the items open
    ''' in inspectors, then the default calendar's items. An item is skipped in the second pass when
    ''' equalItem finds one with the same CreationTime already listed.
    ''' </summary>
    Private Function GetListOfNewAppointment() As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        Dim liste As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem) = New List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        Dim oInsp As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim newCurrentAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim appointmentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        ' Replaced here and not cleared, so callers see only the open items from this call.
        openedAppointments = New List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetListOfNewAppointment")

        Try
            ' Only inspectors showing an AppointmentItem that common.isInspectorOpened accepts are
            ' considered.
            For Each oInsp In My.Component.ApplicationManager.Application.Inspectors
                If (TypeOf oInsp.CurrentItem Is Microsoft.Office.Interop.Outlook.AppointmentItem) Then
                    If common.isInspectorOpened(oInsp) Then
                        newCurrentAppointment = oInsp.CurrentItem
                        ' Besides being newer than dateInit, an open item must have no user
                        ' properties to be counted; the folder pass below checks only the creation
                        ' time.
                        If (newCurrentAppointment.CreationTime > dateInit And newCurrentAppointment.UserProperties.Count = 0) Then
                            liste.Add(oInsp.CurrentItem)
                            openedAppointments.Add(oInsp.CurrentItem)
                        End If
                    End If
                End If
            Next

            appointmentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)

            For Each newCurrentAppointment In appointmentFolder.Items
                currentAppointment = newCurrentAppointment
                ' currentAppointment is set just before this so that equalItem compares against
                ' the folder item in hand.
                If Not (liste.Exists(AddressOf equalItem)) Then
                    If (newCurrentAppointment.CreationTime > dateInit) Then
                        liste.Add(newCurrentAppointment)
                    End If
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewAppointment")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue dans la fonction GetListOfNewAppointment de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x8301_GetListOfNewAppointment_Error
            Diagnostics.Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewAppointment")
            Throw wex
        Finally
            ' Drops the local references to the Outlook objects on every exit path, including when
            ' an exception is thrown.
            appointmentFolder = Nothing
            newCurrentAppointment = Nothing
            oInsp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewAppointment")
        Return liste
    End Function

    ''' <summary>
    ''' Predicate for List.Exists: an item equals currentAppointment when both have the same
    ''' CreationTime, with no other property compared.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.AppointmentItem) As Boolean
        If (item.CreationTime = currentAppointment.CreationTime) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Used with List.ForEach on openedAppointments in Test.
    ''' </summary>
    Private Sub saveAppointment(ByVal appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem)
        appointmentItem.Save()
    End Sub

    ''' <summary>
    ''' Predicate for List.Find in Test. It returns True only when every criterion holds, and an
    ''' item without a subject is rejected before the subject is lowercased.
    ''' </summary>
    Private Function findAppointment(ByVal item As Microsoft.Office.Interop.Outlook.AppointmentItem) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "findAppointment")

        If (item.Subject Is Nothing) Then
            Return False
        End If

        ' The subject comparison ignores case and surrounding spaces. Start is compared to
        ' dateToFind through the current culture's short date and short time strings, so parts
        ' missing from those patterns, such as seconds in most short time patterns, do not count.
        If (item.BusyStatus = Microsoft.Office.Interop.Outlook.OlBusyStatus.olOutOfOffice) And
                Not (item.ReminderSet) And
                (item.Subject.ToLower().Trim() = My.Component.Resources.AuResources.GetStringValue("subject_appointment").ToLower().Trim()) And
                (item.Start.ToShortDateString() = dateToFind.ToShortDateString()) And
                (item.Start.ToShortTimeString() = dateToFind.ToShortTimeString()) Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "findAppointment")
            Return True
        Else
            TraceHelp.FinTrace(Me.GetType().ToString(), "findAppointment")
            Return False
        End If

    End Function

#End Region

End Class
