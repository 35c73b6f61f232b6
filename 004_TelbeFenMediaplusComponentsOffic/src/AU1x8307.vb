' Runs one assessed task against an Access database as a fixed sequence of phases, each called by
' the base lifecycle in turn. PreInit empties the working folder and saves registry and user
' settings. Init copies a source database there and opens the copy. InitComplete opens a form and
' records its controls, the field names of three tables and one saved query's SQL in the fields
' below; PreTest later compares the open database against those records, so InitComplete must run
' before PreTest. Test scores the first record of two tables against resource values, and
' TestComplete restores the saved settings and closes files.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Each overridden phase runs its own steps and, only when they all succeed, ends with the matching
''' MyBase phase. Test is the exception: it returns Ok itself.
''' </summary>
Friend Class AU1x8307
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own code, which is set on the WindowsApplicationException that wraps an
    ''' unexpected error, so a logged error shows which phase failed. An exception that is already a
    ''' WindowsApplicationException is rethrown unchanged and keeps its own number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8307_preinit_error = 74685419
        AU1x8307_init_error = 74685420
        AU1x8307_initcomplete_error = 74685421
        AU1x8307_pretest_error = 74685422
        AU1x8307_test_error = 74685423
        AU1x8307_testcomplete_error = 74685424
    End Enum

#Region "Fields"

    ''' <summary>
    ''' The same instance is passed to the save calls in PreInit and to the restore calls in
    ''' TestComplete, so it must live on this object for the whole lifecycle.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Control lists, one string array per control, are filled in InitComplete and compared by
    ''' ControlFormOK in PreTest. Until InitComplete runs they are empty lists. The end of
    ''' TestComplete sets them to Nothing.
    ''' </summary>
    Private initControlForm As New List(Of String())
    Private initControlSubForm1 As New List(Of String())
    Private initControlSubForm2 As New List(Of String())
    ''' <summary>
    ''' Field name lists come from getFields in InitComplete and are compared by FieldTableOK in
    ''' PreTest. Unlike the control lists, TestComplete leaves them set.
    ''' </summary>
    Private initFieldTableCommandes As New MyListOfString
    Private initFieldTableClients As New MyListOfString
    Private initFieldTableLignesCommandes As New MyListOfString
    ''' <summary>
    ''' Holds the saved query's SQL as read in InitComplete. It stays Nothing until then, and
    ''' PreTest passes it to SQLQueryOK.
    ''' </summary>
    Private SqlInitString As String
#End Region

    ''' <summary>
    ''' Typed view over the inherited pioPaths. DirectCast throws InvalidCastException if pioPaths
    ''' holds another type. The class uses it as an object (WorkingFolder, SourceFilePath) and as an
    ''' indexer keyed by a resource name.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property
#Region "Pre-Init"

    ''' <summary>
    ''' Defines the actions for the pre-initialization task.
    ''' threshold exception number  : 74685419
    ''' </summary>
    ''' <returns>True if all actions are finish with success. Otherwise, false.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace, including each early return and each catch, so
        ' every DebutTrace is paired with exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim readyStateReturned As AssignedUnit.ReadyState

            ' général

            readyStateReturned = My.Component.PreInit.initAU(Resources)
            ' initAU runs first, and a non-Ok state returns here before anything touches the disk
            ' or the settings.
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyStateReturned
            End If
            ' The application is validated before the working folder is emptied, so a refused run
            ' leaves the folder as it was.
            readyStateReturned = My.Component.PreInit.IsValidApplication()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyStateReturned
            End If

            ' Clearing the working folder here means the copy made in Init lands in an empty
            ' folder.
            common.emptyTheFolder(Paths.WorkingFolder)
            ' Settings are saved before CommonTasks and FinalTasks run. TestComplete hands the
            ' same userParameters to RestoreParamDatabase and RestoreParamUser to put them back.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_preinit_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' After success the method does not return Ok itself; the base class decides the final
        ' state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Defines the actions for the initialization task.
    ''' threshold exception number  : 74685420
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so that the Finally block can clear it on every path.
        Dim File As FileInfos

        Try

            Dim readyStateReturned As AssignedUnit.ReadyState

            ' CommonTasks receives the unit's resource set, and a non-Ok result stops Init before
            ' any file is copied.
            readyStateReturned = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyStateReturned
            End If

            'cette fonction a vocation a être dynamique en Fonction du nombre de fichier Access à ouvrir à la racine du dossier SOURCE (SourceFolder)
            Dim Folder As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' A single source/destination pair is built from the resource keys File_SourceName_1
            ' and File_DestinationName_1. Files are copied from Paths.SourceFilePath into the
            ' working folder that PreInit emptied.
            File = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            Folder.FileInfosList.Add(File)
            FileSystem.FileCopy(Folder, False)

            ' Opens the copy, not the source, looking up its path by the same destination key. The
            ' Access arguments are non-exclusive and an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' The returned state, if any, is not examined, so a failure here can only surface as
            ' an exception.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_init_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            File = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Defines the actions for the initcomplete task.
    ''' threshold exception number  : 74685421
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Created before the Try and used only to read the control names and types of the form
        ' opened below.
        Dim myForm As New MyForm()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            Dim readyStateReturned As AssignedUnit.ReadyState

            readyStateReturned = My.Component.InitComplete.CommonTasks()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyStateReturned
            End If

            ' The form is selected and then opened in normal view with its own data mode. It must
            ' be open before GetControlNameType reads its controls.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)

            ' Three snapshots are taken. The first is of the main form alone. The other two each
            ' pair a subform control with its source form name, and PreTest passes the same pairs
            ' to ControlFormOK.
            initControlForm = myForm.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            initControlSubForm1 = myForm.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"))
            initControlSubForm2 = myForm.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"))

            ' Field names of the three tables are recorded here. PreTest compares each table
            ' against its own list.
            initFieldTableCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
            initFieldTableClients = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), Tools.Common.paramField.name, True)
            initFieldTableLignesCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), Tools.Common.paramField.name, True)

            ' Indexing QueryDefs by name throws if the query is missing. That error is wrapped
            ' below with the init-complete code.
            SqlInitString = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(My.Component.Resources.AuResources.GetStringValue("Var_QueryAdressesClients")).SQL

            ' Unlike Init, this phase checks the result of FinalTasks and returns it when it is
            ' not Ok.
            readyStateReturned = My.Component.InitComplete.FinalTasks()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyStateReturned
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            ' The message text is the same as Init's, so only ErrorNumber tells the two phases
            ' apart in a log.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_initcomplete_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' Defines the actions for the pre-test task.
    ''' threshold exception number  : 74685422
    ''' </summary>
    ''' <returns>True if all actions are finish with success. Otherwise, false.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' The checks run in a fixed order and stop at the first non-Ok state. Existence and state
        ' checks come first, so the structure comparisons further down only run against objects
        ' already found.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim readyStateReturned As AssignedUnit.ReadyState

            ' général
            readyStateReturned = My.Component.PreTest.CommonTasks()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' Access is activated before the open database is checked against the working copy
            ' that Init opened.
            My.Component.ApplicationManager.Activate()
            readyStateReturned = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' objetcts
            readyStateReturned = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
            ' Only two of the three tables get an existence check. The third,
            ' TableLignesCommandes, is still compared field by field further down.
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AcObjectType.acTable)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' Existence is checked by the source form names. The open, active and mode checks
            ' below use Var_Form instead.
            readyStateReturned = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' The form must be both open and the active object before its mode and controls are
            ' examined.
            readyStateReturned = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If
            readyStateReturned = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' A non-Ok result from the edit-mode check ends PreTest like every other check.
            readyStateReturned = My.Component.PreTest.IsInEditMode(True)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' form
            readyStateReturned = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
            ' Compares the open form against the list recorded in InitComplete. Any control added,
            ' removed or changed since then gives a non-Ok state.
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' The subform overloads take the same form, subform control and source form names that
            ' were used when the snapshot was taken.
            readyStateReturned = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"), initControlSubForm1)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"), initControlSubForm2)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' SourceFormOK checks what each form or subform control is bound to: first the main
            ' form, then the two subform controls.
            readyStateReturned = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"))
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"))
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            ' tables
            readyStateReturned = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTableCommandes)
            ' Each table is compared against its own field list from InitComplete, so the order of
            ' these three calls does not matter.
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), initFieldTableClients)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            readyStateReturned = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), initFieldTableLignesCommandes)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            'querydef
            readyStateReturned = My.Component.PreTest.SQLQueryOK(My.Component.Resources.AuResources.GetStringValue("Var_QueryAdressesClients"), SqlInitString)
            ' The saved query's current SQL is compared with the text recorded at InitComplete.
            ' Any later edit to the query gives a non-Ok state.
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If

            'final task
            readyStateReturned = My.Component.PreTest.FinalTasks()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateReturned
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_pretest_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' On success the base class supplies the final state.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Defines the actions for the test task.
    ''' threshold exception number  : 74685423
    ''' </summary>
    ''' <returns>True if all actions are finish with success. Otherwise, false.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Declared outside the Try so that Finally can close both recordsets. Finally also runs
        ' when Test returns early from inside the Try.
        Dim tableCommandeRecord As DAO.Recordset = Nothing
        Dim tableLigneCommandeRecord As DAO.Recordset = Nothing

        ' A new Result replaces the caller's on every call. Because the parameter is ByRef, the
        ' caller sees this instance even on the early wrong-answer returns.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Table-type recordsets give an exact RecordCount and sit on the first record when the
            ' table is not empty. Only that current record of each table is ever read.
            tableCommandeRecord = My.Component.ApplicationManager.Application.CurrentDb().OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), DAO.RecordsetTypeEnum.dbOpenTable)
            tableLigneCommandeRecord = My.Component.ApplicationManager.Application.CurrentDb().OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), DAO.RecordsetTypeEnum.dbOpenTable)

            ' Either table being empty counts as a wrong answer.
            If tableCommandeRecord.RecordCount = 0 Or tableLigneCommandeRecord.RecordCount = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                ' A wrong answer still returns ReadyState Ok. The outcome travels in result,
                ' whose Score stays as New AssignedUnit.Result left it; only a full pass sets
                ' 100.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Key names are built from the loop index; for example, i = 3 reads the key
            ' "Var_Field3_Name". A Null in any of fields 1 to 4 counts as a wrong answer. This
            ' check also keeps the DirectCast to Date below from meeting a DBNull.
            For i As Integer = 1 To 4
                If IsDBNull(tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field" & i & "_Name")).Value) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Fields 5 to 7 are read from the order-lines table, with the same Null rule.
            For i As Integer = 5 To 7
                If IsDBNull(tableLigneCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field" & i & "_Name")).Value) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Or evaluates every operand, so all comparisons run. Text comparisons are
            ' case-insensitive because both sides are lowered. The date is compared part by part
            ' as unpadded numbers: a date of 5 March gives Day "5" and Month "3", so a resource
            ' value of "05" would never match. Field 4 must be a Boolean False ("False" lowered to
            ' "false"), and field 7 must print as "2". A field 2 value that is not a Date throws
            ' InvalidCastException, which is wrapped with the test code.
            If tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field1_Name")).Value.ToString().ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_NumCom").ToLower Or _
               DirectCast(tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Day.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateDay") Or _
               DirectCast(tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Month.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateMonth") Or _
               DirectCast(tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Year.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateYear") Or _
               tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field3_Name")).Value.ToString().ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Field3_Value").ToLower Or _
               tableCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field4_Name")).Value.ToString().ToLower <> "false" Or _
               tableLigneCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field5_Name")).Value.ToString().ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Field5_Value").ToLower Or _
               tableLigneCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field6_Name")).Value.ToString().ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Field6_Value").ToLower Or _
               tableLigneCommandeRecord.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field7_Name")).Value.ToString().ToLower <> "2" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passes, and this is the only place Score is set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_test_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            ' Runs on every exit, including the early returns, so neither recordset is left open.
            If tableCommandeRecord IsNot Nothing Then tableCommandeRecord.Close()
            If tableLigneCommandeRecord IsNot Nothing Then tableLigneCommandeRecord.Close()
            tableCommandeRecord = Nothing
            tableLigneCommandeRecord = Nothing
        End Try

        ' The "Ok" tag marks a full pass. Wrong answers were traced with "Html_Response_SRF", and
        ' exceptions are traced with no tag.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Unlike the other phases, the base Test is not called; Ok is returned directly.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region
#Region "TestComplete"

    ''' <summary>
    ''' Defines the actions call before returning the control back to jalralor software
    ''' threshold exception number  : 74685424
    ''' </summary>
    ''' <returns>True if all actions are finish with success. Otherwise, false.</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim readyStateReturned As AssignedUnit.ReadyState

            ' When CommonTasks returns None, the working folder's files are still closed. A failed
            ' close replaces the None state, otherwise None is returned. Any other non-Ok state
            ' returns at once without that cleanup.
            readyStateReturned = My.Component.TestComplete.CommonTasks()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyStateReturned.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyStateReturned
            End If

            ' Database parameters are restored while the working copy is still open, and only then
            ' is that file closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' The remaining open files are closed before user parameters are restored. A non-Ok
            ' state here skips the restore.
            readyStateReturned = My.Component.TestComplete.CloseOtherFiles()
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyStateReturned
            End If

            ' Restores the user settings that PreInit saved into userParameters.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' A last close over the whole working folder runs before finalTasks receives the same
            ' folder.
            readyStateReturned = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If readyStateReturned.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyStateReturned
            End If

            ' Its result, if any, is not examined.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8307_testcomplete_error
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        initControlForm = Nothing
        initControlSubForm1 = Nothing
        initControlSubForm2 = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only after every cleanup step returned Ok. The base class gives the final state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
