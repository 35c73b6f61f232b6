' Drives one Access exercise through the assigned-unit lifecycle. It saves the user's settings,
' copies a source database into the working folder and opens that copy. It then records the field
' names of two tables and the controls of a form and its subform, and before each test checks that
' the database still matches that record. The test looks for a subform control of the expected
' name and source inside the main form, and gives 100 only when both its child and master link
' fields equal a configured field name. Settings captured in PreInit are restored in TestComplete,
' and the record taken in InitComplete is compared in PreTest, so InitComplete must run before
' PreTest. Each phase returns the first non-Ok state it meets, passes WindowsApplicationException
' through unchanged and wraps any other exception with an error number for that phase.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Each phase override opens and closes its trace with TraceHelp, on every early return and in
''' every catch block. All overrides except Test end by calling the base implementation, and they
''' reach it only when every step came back Ok.
''' </summary>
Friend Class AU1x6306
    Inherits AssignedUnitModel

#Region "User variables"
    'Description : User Variables used in the different procedures
    Dim userSettings As New UserParameters
    ''' <summary>
    ''' Helper used for emptying the working folder in PreInit, listing table fields in InitComplete
    ''' and comparing control lists in ControlSubFormOK.
    ''' </summary>
    Dim commonTools As New Tools.Common
    Dim dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Field names of the table named by the Var_TableCommandes resource. They are captured in
    ''' InitComplete and passed to FieldTableOK in PreTest as the expected set.
    ''' </summary>
    Dim initFieldTable1 As New MyListOfString
    ''' <summary>
    ''' Field names of the table named by the Var_TableClients resource, captured and checked the
    ''' same way as initFieldTable1.
    ''' </summary>
    Dim initFieldTable2 As New MyListOfString
    ''' <summary>
    ''' One two-element array per control of the main form, holding the control name and the type
    ''' name from GetType. Entries keep the order of the Controls collection, and CompareList306
    ''' compares them by position, so that order matters.
    ''' </summary>
    Dim initControlForm As New List(Of String())
    ''' <summary>
    ''' The same name and type-name pairs for the subform, read while it is open as a standalone
    ''' form in InitComplete and checked later by ControlSubFormOK.
    ''' </summary>
    Dim initControlSubForm As New List(Of String())
#End Region

#Region "AU Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            'Description : Define here the Guid of the Assigned Unit
            '              identified in the Assigned_Unit table of the 2011 database

            Return New System.Guid()

        End Get
    End Property
#End Region
    ''' <summary>
    ''' Returns the base pioPaths typed as Paths, so callers get WorkingFolder, SourceFilePath and
    ''' the by-key indexer. Shadows hides the base member only when it is reached through this type.
    ''' DirectCast throws InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(MyBase.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#Region "Assigned Unit Procedures"

    ''' <summary>
    ''' Prepares the machine before any working copy exists. The application checks come first. The
    ''' working folder is emptied so that Init copies into a clean folder. The user's registry and
    ''' database settings are stored in userSettings before CommonTasks and FinalTasks run, because
    ''' TestComplete reads that same object to restore them.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            'Description : Put in this procedure :
            '              - Actions that must be done before the beginning of initialization
            '              - Actions to set the good environment

            'perform common tasks in preinit
            Dim state As ReadyState

            'check if the application is running and get the database name
            state = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state goes back to the caller as it is, and MyBase.PreInit is not called in
            ' that case.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            'clean the working folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Get and save user settings here
            My.Component.PreInit.SaveRegistryValues(userSettings)

            'Perform commont tasks and check registry, then close the App
            'and set the good user parameters
            My.Component.PreInit.CommonTasks()

            'Get and Save Database user settings here
            My.Component.PreInit.SaveParamUser(userSettings)

            'perform final tasks (i.e set the good user parameters et close the application)
            My.Component.PreInit.FinalTasks(userSettings)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by the helpers already carries its own number,
            ' so it is rethrown unchanged with its original stack, and only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception, tagged with
            ' this phase's number and written to Trace before it is thrown.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when no step returned early.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder that PreInit emptied and opens the copy
    ''' in Access, so later phases work on the copy and not on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos

        Try
            'Description : Put in this procedure :
            '              - Actions to set the good environment

            'Perform common tasks in init
            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Nothing is copied or opened when CommonTasks fails.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return state
            End If

            ' The folders come from Paths and the file names come from the File_SourceName_1 and
            ' File_DestinationName_1 resources, so renaming the exercise file is a resource
            ' change, not a code change.
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.WorkingFolder

            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add((fileInfo))
            FileSystem.FileCopy(folderInfo, False)

            ' Opens the path found under the File_DestinationName_1 key, the same key used for the
            ' copied file's name. The False argument is the Exclusive flag of OpenCurrentDatabase,
            ' so the database opens in shared mode.
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)
            'Perform final tasks that set the good user parameters
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae
        Finally
            ' Clearing the locals here happens on every exit path, including the rethrows.
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens the exercise form and records the reference state that PreTest compares against: the
    ''' field names of both tables and the name and type name of every control on the form and on
    ''' the subform.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim ctrl As Control = Nothing
        'Description : Put in this procedure :
        '              - All actions necessary for your Assigned Unit
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Dim frm As Form = Nothing
        Dim myFrm As Form = Nothing

        Try
            Dim i, iCount As Integer

            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()

            ' When CommonTasks fails, nothing is opened and the snapshot fields keep whatever they
            ' held before.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return state
            End If


            With ApplicationManager.Application
                ' With True, SelectObject selects the form in the navigation pane before OpenForm.
                ' The form stays open afterwards, and PreTest's isObjectOpened and
                ' isObjectActivated checks on Var_Form rely on that.
                .DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
                .DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
                ' Both field lists are replaced by what getFields returns for the name parameter,
                ' so they reflect the tables as they are at this moment.
                initFieldTable1 = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
                initFieldTable2 = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), Tools.Common.paramField.name, True)
                frm = .Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
                ' The loop goes by index so the list keeps the collection order. For example, a
                ' form holding Label1 then Text1 yields the pairs for Label1 and then Text1, and
                ' CompareList306 later expects them at those same positions.
                For i = 0 To frm.Controls.Count - 1
                    ctrl = frm.Controls(i)
                    initControlForm.Add({ctrl.Name, ctrl.GetType().Name})
                Next

                ' The subform is opened as a standalone form so its controls can be read directly,
                ' without going through the main form's SubForm control.
                .DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))
                myFrm = .Forms(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))
                For iCount = 0 To myFrm.Controls.Count - 1
                    ctrl = myFrm.Controls(iCount)
                    initControlSubForm.Add({ctrl.Name, ctrl.GetType().Name})
                Next
                ' Closed right after its controls are read. SourceSubFormOK and ControlSubFormOK
                ' treat an open form with the subform's name as the standalone case, so leaving it
                ' open would change which branch they take during PreTest.
                .DoCmd.Close(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)
            End With

            state = My.Component.InitComplete.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wae
        Finally
            frm = Nothing
            myFrm = Nothing
            ctrl = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Checks, in a fixed order, that the session still matches what Init and InitComplete set up,
    ''' and returns the first non-Ok state so the caller can show its dialog and start again.
    ''' Existence checks come before the mode, source and structure checks, because those later
    ''' steps look up Access objects by name and would throw on a missing or closed one.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            'Description : Put in this procedure :
            '              - Pre Test Actions

            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' Activate application
            ApplicationManager.Activate()

            ' Uses the same File_DestinationName_1 key that Init opened, so the two places must
            ' stay in step.
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Commandes" table exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "clients" table exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AcObjectType.acTable)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Form" form exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "SubForm" Sub form exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), AcObjectType.acForm)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Form" form is opened
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Form" form is activated
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check if the Form's mode (record) is the right one
            state = My.Component.PreTest.IsInEditMode(False)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Form" form mode (design or unsave mode) is the right one
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Commandes" table mode (design or unsave mode) is the right one
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'check if "Clients" table mode (design or unsave mode) is the right one
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AcObjectType.acTable)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check if ther "Form" form's source is the right one
            state = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check if the "SubForm" sub form's source is the right one
            state = SourceSubFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm"))

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check if the "Commandes" table's fields are all valid
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTable1)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check if the "Clients" table's fields are all valid
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), initFieldTable2)
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check ther list of objects composing the 'Form' form
            state = ControlFormOK306(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Check ther list of objects composing the 'SubForm' sub form
            state = ControlSubFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), initControlSubForm)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'perform final tasks (maximize the application window if the app was minimized)
            state = My.Component.PreTest.FinalTasks()

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Returns Ok whenever the check itself ran; the outcome goes in result. A missing or unmatched
    ''' subform gives message A, and wrong link fields give message B. In both of those cases Score
    ''' keeps the value the new Result set, and Score becomes 100 only when both checks pass.
    ''' </summary>
    <CLSCompliant(False)>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim frm As Form = Nothing
        Dim subFrm As SubForm = Nothing

        ' A fresh Result is assigned before anything else, so the caller gets a new one even when
        ' an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            Dim i As Integer

            ' Looking up Forms by name throws if the form is not open. That surfaces as a wrapped
            ' Test error, not as message A.
            frm = ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            For i = 0 To frm.Controls.Count - 1
                ' Scans every control without stopping, so if several SubForm controls match, the
                ' last one wins. A match needs the control name to equal Var_SubForm and its
                ' SourceObject to equal it ignoring case. The name is compared without lowering
                ' case, and And evaluates both sides.
                If TypeOf frm.Controls(i) Is SubForm Then

                    If DirectCast(frm.Controls(i), SubForm).Name = My.Component.Resources.AuResources.GetStringValue("Var_SubForm") And DirectCast(frm.Controls(i), SubForm).SourceObject.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_SubForm").ToLower Then
                        subFrm = DirectCast(frm.Controls(i), SubForm)
                    End If

                End If
            Next i
            ' For example, if the subform is embedded but its SourceObject points to another form,
            ' subFrm stays Nothing and the user gets message A.
            If subFrm Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both link properties must equal Var_FieldCode, compared without lowering case. Or
            ' evaluates both sides, so a correct child link combined with an empty master link
            ' still gives message B.
            If subFrm.LinkChildFields <> My.Component.Resources.AuResources.GetStringValue("Var_FieldCode") Or subFrm.LinkMasterFields <> My.Component.Resources.AuResources.GetStringValue("Var_FieldCode") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when a matching subform was found and both links passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wae
        Finally
            frm = Nothing
            subFrm = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Undoes the session in a fixed order. Database parameters are restored while the working copy
    ''' is still open. Then the working file and other files are closed, user parameters are
    ''' restored, every file left in the working folder is closed, and finalTasks runs on that
    ''' folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            'Description : In this function put :
            '              - The user level close actions.
            '              - The user parameter restore

            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()

            ' A None state from CommonTasks still closes every file in the working folder before
            ' returning. If that close fails, its state replaces the original one; otherwise the
            ' original state is returned. Any other non-Ok state returns straight away.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            ' Placed before CloseWorkingFile, so it runs while the copy opened in Init is still
            ' open.
            My.Component.TestComplete.RestoreParamDatabase(userSettings)

            ' Closes the copy through the same File_DestinationName_1 key that Init used to open
            ' it.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'close other files
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            ' User-level settings saved in PreInit are restored only after the Access files have
            ' been closed.
            My.Component.TestComplete.RestoreParamUser(userSettings)

            'close all database files opened in working folder

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'Release Object variables
        initFieldTable1 = Nothing
        initFieldTable2 = Nothing
        initControlForm = Nothing
        initControlSubForm = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


    ''' <summary>
    ''' Reads the form's current controls into name and type-name pairs in collection order and
    ''' checks them against the expected list with CompareList306. On a mismatch it returns
    ''' ShowDialogAndStartAgain with the General_Message_N warning naming the form. The form must be
    ''' open, since Forms(formName) is used directly. The initControlForm parameter hides the field
    ''' of the same name inside this method.
    ''' </summary>
    Function ControlFormOK306(ByVal formName As String, ByVal initControlForm As List(Of String())) As ReadyState
        Dim ctrl As Control = Nothing
        Dim msgcontent As New MessageBoxContent
        Dim currentControlForm As New List(Of String())
        Dim frm As Form = Nothing
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType().ToString, "ControlFormOK306")
        Try

            'Create a new Table to receive current 'form' form's objects.
            'Populate the table with the current objects (name, type) of the form.
            frm = ApplicationManager.Application.Forms(formName)
            For i = 0 To frm.Controls.Count - 1
                ctrl = frm.Controls(i)
                currentControlForm.Add({ctrl.Name, ctrl.GetType().Name})
            Next

            'Compare the current object table and the original one.
            If CompareList306(initControlForm, currentControlForm) = False Then
                'Set the parameters of the message box
                With msgcontent
                    ' The #1 placeholder in the resource text is replaced with the form name.
                    .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_N").Replace("#1", formName)
                    .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType().ToString, "ControlFormOK306", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgcontent)
            Else
                TraceHelp.FinTrace(Me.GetType().ToString, "ControlFormOK306", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "ControlFormOK306")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK306 de pré-test d'une AU", ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_ControlFormOK306_Error
            TraceHelp.FinTrace(Me.GetType().ToString, "ControlFormOK306")
            Throw wae
        Finally
            currentControlForm = Nothing
            frm = Nothing
            ctrl = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the subform's record source wherever the subform currently lives. It tries three
    ''' places in order: an open standalone form named subFormName, a SubForm control of that name
    ''' inside formName, and, if neither exists, the Var_SubForm form opened just for this check.
    ''' Names and record sources are compared ignoring case. Any mismatch returns
    ''' ShowDialogAndStartAgain with the General_Message_M warning naming the subform.
    ''' </summary>
    Function SourceSubFormOK(ByVal formName As String, ByVal subFormName As String, ByVal sourceSubForm As String) As ReadyState
        Dim msgcontent As New MessageBoxContent
        Dim formExist As Boolean = False
        Dim subFormExist As Boolean = False
        TraceHelp.DebutTrace(Me.GetType().ToString, "SourceSubFormOK")
        Try
            Dim i, l As Integer
            ' The warning is built up front so each failing branch can return it directly. Its
            ' texts are read from Resources rather than from My.Component.Resources.AuResources,
            ' which the other methods use.
            With msgcontent
                .Message = Resources.GetStringValue("General_Message_M").Replace("#1", subFormName)
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' Forms lists only open forms, so this loop finds the subform only when it is open on
            ' its own. The first name match decides the result: a matching RecordSource leaves the
            ' loop, and any other value returns the warning.
            For i = 0 To ApplicationManager.Application.Forms.Count - 1
                'check if the subform exists as a form and if his source is correct.
                If ApplicationManager.Application.Forms(i).Name.ToLower = subFormName.ToLower Then
                    formExist = True
                    If ApplicationManager.Application.Forms(i).RecordSource.ToLower = sourceSubForm.ToLower Then
                        Exit For
                    End If
                    TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgcontent)
                End If
            Next i

            ' Reached only when no open form has the subform's name.
            If Not formExist Then
                ' Look in the 'form' form if a subform object exists with his name and source correct.
                For l = 0 To ApplicationManager.Application.Forms(formName).Controls.Count - 1
                    'check if the subform exists as a sub form and if the sub form's source is correct.
                    If TypeOf ApplicationManager.Application.Forms(formName).Controls(l) Is SubForm AndAlso DirectCast(ApplicationManager.Application.Forms(formName).Controls(l), SubForm).Name.ToLower = subFormName.ToLower Then
                        subFormExist = True
                        ' A SubForm control whose SourceObject starts with report. holds a report,
                        ' so there is no form record source to read. It still counts as found, and
                        ' the method ends Ok without checking a source.
                        If Not DirectCast(ApplicationManager.Application.Forms(formName).Controls(l), SubForm).SourceObject.ToLower.StartsWith("report.") Then
                            'Check if the source of the subform is the right one.
                            If DirectCast(ApplicationManager.Application.Forms(formName).Controls(l), SubForm).Form.RecordSource.ToLower = sourceSubForm.ToLower Then
                                Exit For
                            End If
                            TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                            Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgcontent)
                        End If
                    End If
                Next l

                ' Opens Var_SubForm rather than subFormName. PreTest passes Var_SubForm as
                ' subFormName, so both name the same form there.
                If Not subFormExist Then
                    ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))
                    'Check ther source of the subform. 
                    If ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_SubForm")).RecordSource.ToLower = sourceSubForm.ToLower Then
                    Else
                        TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgcontent)
                    End If
                End If
            End If

            TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK", "Ok")

            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceSubFormOK de pré-test d'une AU", ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_SourceSubFormOK_Error
            TraceHelp.FinTrace(Me.GetType().ToString, "SourceSubFormOK")
            Throw wae
        Finally

            'Close the sub form if it was opened for the test and if it doesn't exist in the 'form' form.
            If Not formExist And Not subFormExist Then
                ApplicationManager.Application.DoCmd.Close(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns True when list2 starts with the same entries as list1. A shorter list2 fails at
    ''' once. Otherwise each string of each list1 array is compared with the string at the same
    ''' position in list2, and extra trailing entries in list2 are ignored. For example, a snapshot
    ''' of 3 controls against a form of 4 whose first 3 match in order gives True, while the same 3
    ''' controls in another order give False. An empty list1 gives True.
    ''' </summary>
    Public Function CompareList306(ByVal list1 As List(Of String()), ByVal list2 As List(Of String())) As Boolean
        Dim i As Integer
        Dim j As Integer

        TraceHelp.DebutTrace(Me.GetType().ToString, "CompareList306")
        If list2.Count < list1.Count Then
            Return False
        ElseIf list2.Count = list1.Count Or list2.Count > list1.Count Then
            For i = 0 To list1.Count - 1
                For j = 0 To list1(i).Length - 1
                    If list1(i)(j).ToString <> list2(i)(j).ToString Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "CompareList306")
                        Return False
                    End If
                Next j
            Next i
        End If
        TraceHelp.FinTrace(Me.GetType().ToString, "CompareList306")
        Return True

    End Function
    ''' <summary>
    ''' Collects the subform's current controls as name and type-name pairs from the same three
    ''' places, in the same order, as SourceSubFormOK. It compares them with the expected list
    ''' through commonTools.CompareList and returns ShowDialogAndStartAgain with the
    ''' General_Message_L warning on a mismatch. The initControlForm parameter hides the field of
    ''' that name.
    ''' </summary>
    Function ControlSubFormOK(ByVal formName As String, ByVal subFormName As String, ByVal initControlForm As List(Of String())) As ReadyState
        Dim ctrl As Control = Nothing
        Dim msgcontent As New MessageBoxContent
        Dim currentControlForm As New List(Of String())
        Dim formExist As Boolean = False
        Dim subFormExist As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString, "ControlSubFormOK")
        Try
            Dim i, j, iCount As Integer
            'Verify if the subform exist as a form object, if not use the 'SubForm' form in the 'form' form.

            With msgcontent
                .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_L").Replace("#1", subFormName)
                .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' Forms lists only open forms, so this branch collects controls only when the subform
            ' is open on its own. The controls are read through Forms(subFormName).
            For i = 0 To ApplicationManager.Application.Forms.Count - 1
                If ApplicationManager.Application.Forms(i).Name.ToLower = subFormName.ToLower Then
                    'Add to the table of the current objects composing the sub form.
                    'and change the boolean of the form and subform existence.
                    formExist = True
                    For iCount = 0 To ApplicationManager.Application.Forms(subFormName).Controls.Count - 1
                        ctrl = ApplicationManager.Application.Forms(subFormName).Controls(iCount)
                        currentControlForm.Add({ctrl.Name, ctrl.GetType().Name})
                    Next
                End If
            Next i

            'Add to the table of the current objects composing the 'SbForm' form.
            'and change the boolean existence of the subform.
            If formExist = False Then
                For iCount = 0 To ApplicationManager.Application.Forms(formName).Controls.Count - 1
                    If TypeOf ApplicationManager.Application.Forms(formName).Controls(iCount) Is SubForm Then
                        ' Inside the main form, the SubForm control must match on both name and
                        ' SourceObject, ignoring case. Its controls are then read through its
                        ' embedded Form.
                        If DirectCast(ApplicationManager.Application.Forms(formName).Controls(iCount), SubForm).Name.ToLower = subFormName.ToLower AndAlso DirectCast(ApplicationManager.Application.Forms(formName).Controls(iCount), SubForm).SourceObject.ToLower = subFormName.ToLower Then
                            subFormExist = True
                            For j = 0 To DirectCast(ApplicationManager.Application.Forms(formName).Controls(iCount), SubForm).Form.Controls.Count - 1
                                ctrl = DirectCast(ApplicationManager.Application.Forms(formName).Controls(iCount), SubForm).Form.Controls(j)
                                currentControlForm.Add({ctrl.Name, ctrl.GetType().Name})
                            Next
                        End If
                    End If
                Next

                If subFormExist = False Then
                    ' Opened as a standalone form, just as InitComplete opened it, so the controls
                    ' are read the same way the snapshot was taken. The Finally block closes it
                    ' again.
                    ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))
                    For iCount = 0 To ApplicationManager.Application.Forms(subFormName).Controls.Count - 1
                        ctrl = ApplicationManager.Application.Forms(subFormName).Controls(iCount)
                        currentControlForm.Add({ctrl.Name, ctrl.GetType().Name})
                    Next iCount
                End If
            End If

            If commonTools.CompareList(initControlForm, currentControlForm) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString, "ControlSubFormOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgcontent)
            Else
                TraceHelp.FinTrace(Me.GetType().ToString, "ControlSubFormOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "ControlSubFormOK")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlSubFormOK de pré-test d'une AU", ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6306_ControlSubFormOK_Error
            TraceHelp.FinTrace(Me.GetType().ToString, "ControlSubFormOK")
            Throw wae
        Finally

            'Close the subfOrm if it was opened for the test and if it doesn't exist in the form.
            If Not formExist And Not subFormExist Then
                ApplicationManager.Application.DoCmd.Close(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)
            End If
            currentControlForm = Nothing
            ctrl = Nothing
        End Try

    End Function
#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the wrapped exceptions: one per phase and one for each helper that
    ''' wraps its own errors. CompareList306 has no entry because it catches nothing.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6306_PreInit_Error = 44507041
        AU1x6306_Init_Error = 44507042
        AU1x6306_InitComplete_Error = 44507043
        AU1x6306_PreTest_Error = 44507044
        AU1x6306_Test_Error = 44507045
        AU1x6306_TestComplete_Error = 44507046
        AU1x6306_ControlFormOK306_Error = 44507059
        AU1x6306_SourceSubFormOK_Error = 44507060
        AU1x6306_ControlSubFormOK_Error = 44507061
    End Enum
#End Region
End Class
