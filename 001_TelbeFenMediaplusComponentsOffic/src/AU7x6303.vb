Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop


''' <summary>
''' This exercise step prepares a calendar exercise with a practice contacts folder. It scores
''' whether the tagged meeting request lists the contact as an optional attendee, then restores
''' the saved registry values and user parameters. The framework calls PreInit, Init, PreTest,
''' Test and TestComplete in that order.
''' </summary>
Friend Class AU7x6303
    Inherits AssignedUnitModel

    ' Variable use to save and restore user parameters
    Dim userParams As UserParameters = New UserParameters

    ' object using to manage Jalralor folders
    Dim jalralorManager As JalralorFolderManager = New JalralorFolderManager

    ' object using common tasks
    Dim commonTools As Tools.Common = New Tools.Common

    ' object using to display windows infos to the final user
    Dim dialogBoxTool As DialogBox = New DialogBox

    ' Enumeration of the possible exceptions
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' There is one number per phase, consecutive from 42506692. Each catch block assigns
        ''' one of them to ErrorNumber on the wrapped exception.
        ''' </summary>
        AU7x6303_PreInit_Error = 42506692
        AU7x6303_Init_Error = 42506693
        AU7x6303_InitComplete_Error = 42506694
        AU7x4303_PreTest_Error = 42506695
        AU7x4303_Test_Error = 42506696
        AU7x4303_TestComplete_Error = 42506697
    End Enum

    ' contact name of the item appointment
    Private contactName1 As String = String.Empty
    Private contactName2 As String = String.Empty
    Private contactName3 As String = "contact-3"
    Private contactNameOrganizer As String = String.Empty


    ' Used to represent unique id of an item
    Private entryId As String = String.Empty

    ''' <summary>
    ''' Use to identify of an assigned Unit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' The paths object is used to manage folder and file path used in the course ressources
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            ' Shadows hides the base property instead of overriding it. Code that holds the
            ' object as AssignedUnitModel reaches the base Paths, and only code typed as this
            ' class sees the Outlook.Component.Paths signature. Both accessors forward to
            ' MyBase.Paths, so there is a single stored value.
            Return MyBase.Paths
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property


    ''' <summary>
    ''' The PreInit step is known as an action before the initialisation of the assigned unit.
    ''' The student has not already seen the exercise statement.
    ''' You can use this step to make an action independently of an action made by the student. 
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        'write the method name in the log traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' check if requirements to execute the assigned unit are satisfied
            Dim state As ReadyState
            '----------------------------------------------------------------------
            '----------------------------------------------------------------------
            '-------------------- Start of PreInit tasks --------------------------


            ' Initialize various informations about the assigned unit
            state = My.Component.PreInit.initAU(Resources)
            ' Each early return before FinalTasks skips both FinTrace and MyBase.PreInit.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            '---------------------------------------------------------------------
            '----------------------------------------------------------------------

            ' check if the application is requiered 
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            ' check if the user closes the dialog box
            state = My.Component.PreInit.IsDialogBoxClosed()
            ' The three checks above run before SaveRegistryValues, so nothing is saved when
            ' the application is invalid or the dialog box is still open.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            ' save the user parameters
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' some common tasks to prepare the exercise
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' By this point the registry values are already saved. A failure here returns with
            ' them saved, and TestComplete's RestoreRegistryValues is what puts them back.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            '----------------------------------------------------------------------
            '-------------------- End of PreInit tasks ----------------------------
            '----------------------------------------------------------------------

            ' check if the user is allowed to see appointments from another user
            state = My.Component.PreInit.isCorrectAccount()
            ' SaveParamUser runs only after the account check passes. RestoreParamUser in
            ' TestComplete is its counterpart.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            ' save this parameters with the right value
            My.Component.PreInit.SaveParamUser(userParams)

            ' to display correctly the folder
            commonTools.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)


            ' final tasks after a successfull PreInit
            state = My.Component.PreInit.FinalTasks()
            ' A failed FinalTasks returns its state and skips MyBase.PreInit. Only the fully
            ' successful path reaches the base call.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'write in the log file the end of the method used
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' ------------------------  Error management  ----------------------------------

        Catch appEx As WindowsApplicationException

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so the error number set
            ' deeper down is kept. Any other exception is wrapped below with this phase's
            ' number.
            Throw

        Catch ex As System.Exception

            ' The original exception is kept as the inner exception, and the message text
            ' stays in French as in the other phases.
            Dim baseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            baseEx.ErrorNumber = enuExceptionNumber.AU7x6303_PreInit_Error
            Trace.TraceError("Error : " + baseEx.ToString)

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw baseEx

        End Try

        'write in the log file the end of the method used
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Jalralor studio processing (it not necessary to call it if you use Jalralor studio)
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Init step is opened to display the course
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        ' The practice contacts folder created in the try block is held here only for this
        ' call.
        Dim jalralorFolder As MAPIFolder = Nothing

        'write the method name in the log traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' create structure object to copy a file and a folder
        Dim infosFile As FileInfos, infosFolder As FolderInfos, folderJALRALOR As FolderInfos

        Try


            '----------------------------------------------------------------------
            '----------------------------------------------------------------------
            '-------------------- Start of init tasks ----------------------------

            ' check if requirements to execute the assigned unit are satisfied
            Dim state As ReadyState = My.Component.Init.CommonTasks()

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'write in the log file the end of the method used
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            '-------------------- End of Init tasks ------------------------------
            '----------------------------------------------------------------------
            '----------------------------------------------------------------------

            '===================================================================================================

            ' SourceFolder is the folder ressources copying to the WorkingFolder
            ' DestinationFolder is the folder after the copy (ex : _workingfolder)

            infosFolder = New FolderInfos
            infosFolder.SourceFolder = Paths.SourceFilePath
            infosFolder.DestinationFolder = Paths.Workingfolder


            '===================================================================================================


            'create jalralor folder
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            'create jalralor items
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            ' display the folder in the address book
            jalralorFolder.ShowAsOutlookAB = True

            ' This shows the explorer's current folder, which PreInit switched to the
            ' calendar, rather than the new contacts folder. The contacts folder is reached
            ' through the address book via ShowAsOutlookAB.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' final tasks after a successfull init
            My.Component.Init.FinalTasks()

            '--------------------------------------------------------------------------------
            '-------------------- End of init tasks -----------------------------------------
            '--------------------------------------------------------------------------------

            ' ------------------------  Error management  ----------------------------------

        Catch appEx As WindowsApplicationException

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception

            ' This is wrapped with AU7x6303_Init_Error. The Finally block below still runs
            ' after this throw.
            Dim baseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            baseEx.ErrorNumber = enuExceptionNumber.AU7x6303_Init_Error
            Trace.TraceError("Error : " + baseEx.ToString)

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw baseEx

        Finally

            infosFolder = Nothing
            infosFile = Nothing
            folderJALRALOR = Nothing

        End Try

        'write in the log file the end of the method used
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Jalralor studio processing (it not necessary to call it if you use Jalralor studio)
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' PreTest step is launched after the action from the student but before the code Test execution.
    ''' This step is used to prepare thousand things to start the test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim appointment As AppointmentItem = Nothing, jalralorFolder As MAPIFolder = Nothing

        'write the method name in the log traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


            '----------------------------------------------------------------------
            '----------------------------------------------------------------------
            '-------------------- Start of pretest tasks ----------------------------

            ' some test to check if you can call a test
            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state
            state = My.Component.PreTest.hasExplorer()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            '-------------------- End of pretest tasks ------------------------------
            '----------------------------------------------------------------------

            ' active the main window
            My.Component.ApplicationManager.Activate(False)

            ' Get current appoinment items to set field with given values
            appointment = CType(commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olAppointmentItem), AppointmentItem)

            ' some test to check if you can call a test
            state = My.Component.PreTest.isObjectOpened(appointment)
            ' This check must stay ahead of the Save and ResolveAll calls, because they
            ' dereference appointment, which the CType above can leave as Nothing.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            ' Use to modify appointmentItem and save it for saving contact name and organizer name
            appointment.Save()
            appointment.Recipients.ResolveAll()
            appointment.Save()
            entryId = appointment.EntryID

            ' some test to check if you can call a test

            state = My.Component.PreTest.hasStillContactInAppointment(appointment, contactName3)
            ' This stops the test early when the expected contact is no longer among the
            ' appointment's recipients, so Test only judges the attendee type.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then Return state

            ' Activate inspector with the current appointment item opened
            appointment.GetInspector.Activate()


            '--------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------

            'pretest final tasks
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'write in the log file the end of the method used
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' ------------------------  Error management  ----------------------------------

        Catch appEx As WindowsApplicationException

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            ' This is wrapped with this phase's error number. The early returns above skip
            ' FinTrace, unlike this path.
            Dim baseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            baseEx.ErrorNumber = enuExceptionNumber.AU7x4303_PreTest_Error
            Trace.TraceError("Error : " + baseEx.ToString)

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw baseEx

        End Try

        'write in the log file the end of the method used
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Jalralor studio processing (it not necessary to call it if you use Jalralor studio)
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Test step is the code to scanned the student action.
    ''' </summary>
    ''' <param name="result">score and message of the test</param>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState


        Dim objectAdded As AppointmentItem = Nothing, listContactToCheck As New List(Of String)

        'write the method name in the log traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Default test score
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Get the added object to test it
            objectAdded = CType(commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olAppointmentItem), AppointmentItem)

            ' Use to modify appointmentItem and save it for saving contact name and organizer name
            objectAdded.Recipients.ResolveAll()
            objectAdded.Save()

            ' the item must be a meeting
            If objectAdded.MeetingStatus <> OlMeetingStatus.olMeeting Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")

                ' This early return and the one below skip FinTrace, so the log shows no end
                ' trace for Test on a failed answer.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' check each recipient
            For i As Integer = 1 To objectAdded.Recipients.Count

                ' The contact counts as matched by either its display name or its resolved
                ' name. A matched recipient whose Type is not olOptional fails with
                ' Html_Response_A. VB's Or does not short-circuit, so both name lookups run
                ' for every recipient.
                If (objectAdded.Recipients.Item(i).Name = jalralorManager.getUserContactName(contactName3) Or _
                    objectAdded.Recipients.Item(i).Name = jalralorManager.getUserContactResolveName(contactName3)) AndAlso _
                    objectAdded.Recipients(i).Type <> OlMeetingRecipientType.olOptional Then ' Must be in recipients as an optional attendee

                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If
            Next


            ' Reached only when the item is a meeting and no matching recipient has a type
            ' other than optional.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            '--------------------------------------------------------------------------------
            '-------------------- End of test -----------------------------------
            '--------------------------------------------------------------------------------

            ' ------------------------  Error management  ----------------------------------

        Catch appEx As WindowsApplicationException

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception

            ' This covers exceptions from the item lookup, ResolveAll, Save and the recipient
            ' loop. The result already assigned above may be left with its default score.
            Dim baseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            baseEx.ErrorNumber = enuExceptionNumber.AU7x4303_Test_Error
            Trace.TraceError("Error : " + baseEx.ToString)

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw baseEx

        End Try

        'write in the log file the end of the method used
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' Test ends with its own ErrorFree state rather than a call to MyBase.Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Step after the Test step to reset the applicatif context. This step is opened to delete the assigned unit
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim appointment As AppointmentItem = Nothing

        'write the method name in the log traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try


            '----------------------------------------------------------------------
            '----------------------------------------------------------------------
            '-------------------- Start of TestComplete Tasks ------------------------

            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()
            ' On a failed CommonTasks the registry values are restored unless the state is
            ' Abord. RestoreParamUser and the item cleanup below are skipped in both cases.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '  Restore registry values
                If state.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParams)

                ' This returns without FinTrace and without MyBase.TestComplete.
                Return state
            End If

            '-------------------- End of TestComplete Tasks ------------------------
            '----------------------------------------------------------------------

            ' restore the user parameters
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' get the current item
            appointment = CType(commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olAppointmentItem), AppointmentItem)

            ' close the current item
            If Not appointment Is Nothing Then appointment.Close(OlInspectorClose.olDiscard)

            ' get appointment item an delete it
            appointment = CType(commonTools.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).StoreID), AppointmentItem)

            ' delete the item
            jalralorManager.deleteCompleteItem(appointment, "JALRALORAppointment303")

            ' delete all view created in the assigned unit
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar))

            ' restore registry key value
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            ' final tasks after a successfull test complete
            My.Component.TestComplete.FinalTasks(Paths)

            '--------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------

            ' ------------------------  Error management  ----------------------------------

        Catch appEx As WindowsApplicationException

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' As in the other phases, an already-wrapped exception keeps its own number;
            ' everything else is wrapped with this phase's number.
            Throw

        Catch ex As System.Exception

            ' This is wrapped with this phase's error number. If the failure happens before
            ' RestoreRegistryValues, the saved registry values are not restored on this path.
            Dim baseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            baseEx.ErrorNumber = enuExceptionNumber.AU7x4303_TestComplete_Error
            Trace.TraceError("Error : " + baseEx.ToString)

            'write in the log file the end of the method used
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw baseEx

        End Try

        'write in the log file the end of the method used
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Jalralor studio processing (it not necessary to call it if you use Jalralor studio)
        Return MyBase.TestComplete()

    End Function
End Class
