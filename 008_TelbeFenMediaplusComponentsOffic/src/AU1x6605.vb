' Runs one assigned unit through the base model's phases against an Access database: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and
' records registry and user settings in userParams, and Init copies one source database into that
' folder and opens the copy. InitComplete takes a snapshot of the table's field names and opens
' the query for editing, and PreTest checks that the database, table and query are still in the
' expected state. Test grades the query's SQL condition into the result, and TestComplete restores
' the settings saved in userParams and closes the files. Every phase except Test returns the first
' non-Ok ReadyState from its helpers or else the base result, and wraps unexpected exceptions with
' a phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component


''' --------------------------------------------------------------------
''' <summary>
''' L'unité assignée AU1x6605
''' </summary>
''' <history>
''' 	25/04/2007	Creation
''' 	01/08/2007  Change en utilisant UserParameters
''' </history>
''' --------------------------------------------------------------------
Friend Class AU1x6605
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit (SaveRegistryValues, SaveParamUser) and read back by TestComplete
    ''' (RestoreParamDatabase, RestoreParamUser), so both phases must run on the same instance for
    ''' the restore to see the saved values.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Shared helper used by PreInit to empty the working folder and by InitComplete to read the
    ''' table's field names.
    ''' </summary>
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names; PreTest
    ''' compares the table against it, so a PreTest without a prior InitComplete on this instance
    ''' compares against the empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test to extract, normalise and split the query's condition into criteria.
    ''' </summary>
    Dim queryTools As New MyQuery
#End Region

    ''' <summary>
    ''' Only the first member has an explicit value, so the rest count up from it: Init is 44507262,
    ''' InitComplete 44507263, PreTest 44507264, Test 44507265 and TestComplete 44507266, and
    ''' inserting a member in the middle shifts every later number.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' PreInit : Erreur lors de la phase de la pré-initialisation
        ''' </summary>
        AU1x6605_PreInit_Error = 44507261

        ''' <summary>
        ''' Init : Erreur lors de la phase d'initialisation
        ''' </summary>
        AU1x6605_Init_Error

        ''' <summary>
        ''' InitComplete: Erreur lors de la phase de fin d'initialisation
        ''' </summary>
        AU1x6605_InitComplete_Error

        ''' <summary>
        ''' PreText : Erreur lors de la phase de pre-test
        ''' </summary>
        AU1x6605_PreTest_Error

        ''' <summary>
        ''' Test : Erreur lors de la phase de test
        ''' </summary>
        AU1x6605_Test_Error

        ''' <summary>
        ''' TestComplete : Erreur lors de la phase de depouillement des resultats du test
        ''' </summary>
        AU1x6605_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Définition du Guid
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim pioGuid As New Guid
            Return pioGuid
        End Get
    End Property

#Region "Paths"
    ''' <summary>
    ''' Hides the base Paths with a typed view over the same base field, so reads and writes here
    ''' and in the base class share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws an InvalidCastException if the base field holds a paths object of
            ' another type; that exception would surface inside a phase and be wrapped as that
            ' phase's error.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes straight into the base field, so the base class sees the new paths at once.
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere le preInit de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, whether an early return, a rethrow or the normal end, calls
        ' FinTrace with the same name, so any new return added here needs its own FinTrace to keep
        ' the trace balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pioReadyState As ReadyState

            ' The two readiness checks come first, so a failed check returns before the working
            ' folder is emptied or any setting is saved.
            pioReadyState = My.Component.PreInit.initAU(Resources)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            'Vérification de l'application
            pioReadyState = My.Component.PreInit.IsValidApplication()
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            'Empty working folder if necessary
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Save parameters of registry
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' The steps after the checks run in a fixed order: empty the working folder, which
            ' Init later fills, then save registry values, run the common tasks, save user
            ' parameters and run the final tasks. Their return values are not inspected, so only
            ' an exception stops this sequence.
            My.Component.PreInit.CommonTasks()

            'Save parameters of user
            My.Component.PreInit.SaveParamUser(userParams)

            'Final tasks
            My.Component.PreInit.FinalTasks(userParams)

        Catch pioWindowsAppEx As WindowsApplicationException
            ' An exception already of the application type is rethrown unchanged, so the error
            ' number set by a deeper helper is kept and not replaced by this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pioEx As Exception
            Dim strError As String
            strError = "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString
            ' Any other exception is wrapped with the original as its inner exception and given
            ' the PreInit number before being logged and thrown.
            Dim pioWindowsAppEx As New WindowsApplicationException(strError, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_PreInit_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioWindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' After a successful run the phase result is whatever the base PreInit returns.
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere l'init de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFileFullInfos As FileInfos
        Dim pioFolderFullInfos As FolderInfos
        Try
            Dim pioReadyState As ReadyState

            ' The common Init tasks receive the unit's resources, and a non-Ok state stops the
            ' phase before any file is copied.
            pioReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return pioReadyState
            End If

            ' Builds a copy request from the source path into the working folder holding exactly
            ' one file pair; both the source and destination file names come from the resources.
            pioFolderFullInfos = New FolderInfos()
            pioFolderFullInfos.SourceFolder = Paths.SourceFilePath
            pioFolderFullInfos.DestinationFolder = Paths.WorkingFolder
            pioFileFullInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            pioFolderFullInfos.FileInfosList.Add(pioFileFullInfos)

            ' The copy must finish before the database is opened on the next line; the meaning of
            ' the False flag lies in FileCopy.
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderFullInfos, False)

            ' The destination file is looked up through the Paths key with the same name as the
            ' resource key, and Access opens that copy, not the source file.
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            'Final tasks
            My.Component.Init.FinalTasks()

        Catch pioWindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pioEx As Exception
            Dim pioWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_Init_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioWindowsAppEx
        Finally
            ' Runs on success, on early return and on exceptions, so the local copy descriptors
            ' are released on every path.
            pioFileFullInfos = Nothing
            pioFolderFullInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Returns the base Init result once the database is open and the final tasks have run.
        Return MyBase.Init()
    End Function


    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere l'InitComplete de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim pioReadyState As ReadyState

            ' Stops before touching Access objects if the common InitComplete tasks report a
            ' non-Ok state.
            pioReadyState = My.Component.InitComplete.CommonTasks()
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return pioReadyState
            End If

            ' Selects the query named in the resources as an Access query object before the field
            ' snapshot and the OpenQuery call below.
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)

            ' The table's field names are captured here, before the query is opened for editing,
            ' and PreTest later checks the table against this list through FieldTableOK.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' Opens the query in normal view and edit data mode; PreTest later requires this query
            ' to be opened and activated.
            ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            'Final tasks
            pioReadyState = My.Component.InitComplete.FinalTasks()
            ' Unlike PreInit, the result of the final tasks is checked here, and a non-Ok state is
            ' returned to the caller in place of the base result.
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return pioReadyState
            End If
        Catch pioWindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pioEx As Exception
            Dim pioWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_InitComplete_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioWindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere le PreTest de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The checks below run in order and stop at the first non-Ok state, so an earlier failure
        ' hides every later one; the order runs from the environment (window, database) to
        ' objects, then to modes and query content.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim pioReadyState As ReadyState

            pioReadyState = My.Component.PreTest.CommonTasks()
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            'On active la fenetre access
            ApplicationManager.Activate()

            ' Checks that the database open in Access is the working copy, using the same Paths
            ' key that Init used to open it.
            pioReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Existence is checked for the table, then the query, before any check that opens or
            ' inspects the query.
            pioReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The meaning of the False argument lies in IsInEditMode; a non-Ok answer ends PreTest
            ' here.
            pioReadyState = My.Component.PreTest.IsInEditMode(False)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The mode check runs separately for the table and the query, and both must pass.
            pioReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The query must be a DAO select query and must use the resource's client table as its
            ' source; otherwise the state that check returns is passed straight back.
            pioReadyState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            ' Passes the query name and the expected source table name, both read from the
            ' resources.
            pioReadyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The query must expose both the date field and the town field, and the grading in
            ' Test searches its condition for the same two names.
            pioReadyState = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            'Vérification du paramétrage de la table Client
            pioReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' A non-Ok state means the table no longer matches the field list captured in
            ' InitComplete.
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The PreTest final tasks run only when every check above returned Ok.
            pioReadyState = My.Component.PreTest.FinalTasks()
            If Not pioReadyState.ReadyState = enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
        Catch pioWindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pioEx As Exception
            Dim pioWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_PreTest_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioWindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere le test de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The result is replaced before tracing starts, so the caller gets a fresh object on every
        ' path, including when an exception is thrown.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Each grading path returns an Ok ReadyState, so the verdict travels only through
        ' result.Message and, on a full pass, result.Score; a missing query or a malformed
        ' condition throws and ends as the Test error.
        Try
            'Vérification de la requête
            Dim Query As Microsoft.Office.Interop.Access.Dao.QueryDef = ApplicationManager.Application.CurrentDb.QueryDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))

            'Determine la condition
            Dim condition As String = queryTools.formatSQLString(queryTools.getSQLCondition(Query), False, False)

            ' Both date parts are parsed with CInt, so a non-numeric resource value or a month
            ' outside 1 to 12 throws and is wrapped as the Test error; the day is always 1.
            Dim oneDate As New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")), CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 1)

            ' Builds an Access date literal in month/day/year order with no zero padding; a month
            ' of 3 gives "#3/1/" followed by the year and "#".
            Dim chaine As String = "#" & oneDate.Month & "/" & oneDate.Day & "/" & oneDate.Year & "#"

            ' The search pattern is the lowercased date field name, ">=" and the literal joined
            ' with no spaces, so it matches only when the formatted condition writes them exactly
            ' that way; if it is absent the grade is response A.
            If condition.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & chaine) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(enuReadyState.Ok)
            End If

            ' Only a count of exactly one goes on: zero gives response C, and more than one gives
            ' response F.
            Dim nbCriterias As Integer = queryTools.countCriterias(condition)

            If nbCriterias = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(enuReadyState.Ok)
            ElseIf nbCriterias > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(enuReadyState.Ok)
            End If

            ' The code then reads entries 0 and 1 of this list, using element 1 as the criterion
            ' text and element 0 of entry 1 as its connector. A list with fewer than two entries
            ' throws, and the error is wrapped as the Test error. The later checks run in a fixed
            ' order: both entries naming the date field gives B; neither naming the town field
            ' gives C; an "or" connector on entry 1 gives E.
            Dim tableTemp As List(Of String()) = queryTools.getCriteriasInCondition(condition)

            'Si troisieme requete
            If tableTemp(0)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) And (tableTemp(1)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower)) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'Si aucun critere ne porte sur la ville
            If (tableTemp(0)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) = False) And (tableTemp(1)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) = False) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'On signale si le dernier elt est un OR
            If (tableTemp(1)(0).ToLower = "or") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(enuReadyState.Ok)
            End If

            ' Accepts four shapes: town = "criterion" or town like "criterion" in one entry and
            ' date >= literal in the other, in either order; for example, entry 0 holding the town
            ' test and entry 1 the date test passes, and anything else gets response D. Because
            ' And does not short-circuit, every Contains call in this expression is evaluated.
            If Not ((tableTemp(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=" & """" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) And (tableTemp(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & chaine))) _
                And Not ((tableTemp(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=" & """" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) And (tableTemp(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & chaine))) _
                And Not ((tableTemp(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " like " & """" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) And (tableTemp(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & chaine))) _
                And Not ((tableTemp(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " like " & """" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) And (tableTemp(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & chaine))) Then
                ' Reached when a town test and a date test are both present but match none of the
                ' four accepted forms, for example a town compared with another value or with a
                ' different operator.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'Fin des Vérifications

            result.Score = 100
            ' Score is set to 100 only on this path; every earlier return leaves the score as the
            ' fresh Result holds it.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch pioWindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pioEx As Exception
            Dim pioWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_Test_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioWindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Traced with "Ok" to mark the full pass, and returns a new Ok state instead of the base
        ' Test result.
        Return New ReadyState(enuReadyState.Ok)
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gere le TestComplete de l'unite assignee
    ''' </summary>
    ''' <history>
    ''' 	25/04/2007	Creation
    ''' </history>
    ''' --------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReadyState As ReadyState

            ' The common TestComplete tasks decide whether cleanup runs at all; any non-Ok state
            ' skips parameter restoration, and only the branch below closes files before
            ' returning.
            pioReadyState = My.Component.TestComplete.CommonTasks()
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' On Ko the files in the working folder are still closed before
                ' returning. Any other non-READY state returns at once and leaves them open.
                If pioReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    ' A failure while closing files takes priority over the state from the common
                    ' tasks and is returned in its place.
                    Dim etatFermetureFichiers As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not etatFermetureFichiers.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return etatFermetureFichiers
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Database settings are restored from userParams before the working file is closed,
            ' and neither call's outcome is checked.
            My.Component.TestComplete.RestoreParamDatabase(userParams)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' The non-working files are closed before user parameters are restored, and a failure
            ' here returns before that restore.
            pioReadyState = My.Component.TestComplete.CloseOtherFiles()
            If pioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Puts back the user settings saved by SaveParamUser in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Everything still open in the working folder is closed before finalTasks receives
            ' that folder, and a non-Ok state stops the phase first.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If pioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' The final tasks get the working folder, the same folder PreInit emptied and Init
            ' copied into.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch pioWindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pioEx As Exception
            Dim pioWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x6605_TestComplete_Error
            Trace.TraceError("Error : " & pioWindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioWindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Once cleanup has finished, the phase result is whatever the base TestComplete returns.
        Return MyBase.TestComplete()
    End Function

End Class
