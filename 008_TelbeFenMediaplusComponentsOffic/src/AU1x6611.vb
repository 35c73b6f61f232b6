' Prepares a working copy of an Access database, checks its state, and then judges the SQL of one
' of its queries, reporting the outcome through resource-keyed messages and a score. Control
' passes through the overridden lifecycle phases in order. Preparation saves registry and user
' settings and then copies and opens the database. A snapshot of the client table's field names
' follows, then preconditions are verified, the query is judged, and cleanup restores the saved
' settings and closes files. State carries across phases: userParameters from the first phase to
' the last, initFieldTable from load completion to the pre-test check, and Paths for every file
' access. Each phase stops at the first helper state that is not Ok and returns it;
' WindowsApplicationException is rethrown as is, and any other exception is wrapped with a
' phase-specific error number.
Imports System.Globalization
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Each override returns the base class result only after all of its own steps succeed; any earlier
''' non-Ok state or exception bypasses the base call.
''' </summary>
Friend Class AU1x6611
    Inherits AssignedUnitModel

#Region "declaration des variables"
    ''' <summary>
    ''' Filled in PreInit when registry values and the parameter database are saved, and read in
    ''' TestComplete to restore them, so the same instance must survive between those phases and
    ''' must not be replaced in between.
    ''' </summary>
    Private userParameters As New Tools.UserParameters

    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the client table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common

    Private dialogbox As New Tools.DialogBox

    'Typed Enumerations 

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, in lifecycle order; a number is attached only when a phase wraps
        ''' an exception that is not already a WindowsApplicationException.
        ''' </summary>
        AU1x6611_PreInit_Error = 44507297
        AU1x6611_Init_Error = 44507298
        AU1x6611_InitComplete_Error = 44507299
        AU1x6611_PreTest_Error = 44507300
        AU1x6611_Test_Error = 44507301
        AU1x6611_TestComplete_Error = 44507302
    End Enum

    ''' <summary>
    ''' Typed view over pioPaths; its indexer with the destination key yields the path passed to
    ''' OpenCurrentDatabase, IsDatabaseOpened and CloseWorkingFile, so all three phases refer to the
    ''' same copied file.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    'variables for the test
    Private initFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' SQL inspection helper used only by Test, to read the group, field, HAVING and condition
    ''' parts of the query definition.
    ''' </summary>
    Private myQuery As New Tools.MyQuery

#End Region

#Region "implementation des methodes"
    ''' <summary>
    ''' The steps after IsValidApplication return no state, so only an exception can stop them once
    ''' both checks have passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
        Try
            'verify the application state

            Dim state As AssignedUnit.ReadyState

            ' initAU receives the unit's Resources first; a non-Ok state here ends PreInit before
            ' anything on disk or in the registry changes.
            state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return state
            End If


            ' The working folder is emptied only after both checks pass, so a rejected application
            ' leaves the previous folder contents in place; the registry and parameter saves must
            ' precede FinalTasks and pair with the restores in TestComplete.
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return state
            End If
            'empty the folder WorkingFolder

            common.emptyTheFolder(Paths.WorkingFolder)
            'save the registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'call common pre Init
            My.Component.PreInit.CommonTasks()
            'save Parameter database
            My.Component.PreInit.SaveParamUser(userParameters)
            'Final tasks
            My.Component.PreInit.FinalTasks(userParameters)

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            ' A bare Throw keeps the original stack and error number; only the trace is closed
            ' here.
            Throw

            'handle generic exception
        Catch e As System.Exception
            ' Any other exception is wrapped, with the original as inner exception, so callers
            ' always receive a WindowsApplicationException carrying this phase's number.
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw exc

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))

        ' Reached only when no check returned early and no exception occurred.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder under a resource-defined name and opens
    ''' that copy, so later phases work on the copy rather than on the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
        Dim rFilesList As FileInfos
        Dim rFoldersList As FolderInfos
        Try

            'call the commontasks
            Dim state As AssignedUnit.ReadyState


            ' Unlike PreInit, the common tasks here take the unit's AuResources; a non-Ok state
            ' returns before any copy is made.
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
                Return state
            End If
            'folder
            rFoldersList = New FolderInfos
            ' Folders come from Paths and file names from resources; a single FileInfos pair is
            ' added, so exactly one file is copied.
            rFoldersList.SourceFolder = Paths.SourceFilePath
            rFoldersList.DestinationFolder = Paths.WorkingFolder


            'copy the files to the working folder
            rFilesList = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                       My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            rFoldersList.FileInfosList.Add(rFilesList)
            ' The copy must complete before the database is opened below in non-exclusive mode; a
            ' copy failure ends Init through the catch blocks, so nothing is opened.
            FileSystem.FileCopy(rFoldersList, False)
            'open file

            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")
            'Final task
            My.Component.Init.FinalTasks()
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw
        Catch e As System.Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_Init_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw exc
        Finally
            'destroy the instances
            rFilesList = Nothing
            ' Finally runs on every exit, including early returns and rethrows; only the local
            ' lists are released, and the opened database stays open for later phases.
            rFoldersList = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
        Try
            ' Tasks call all tasks need te be done after the complete loading of the assigned unit
            Dim state As AssignedUnit.ReadyState

            'call the commontasks
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return state
            End If

            'vérifier que la liste des champs non vide
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)
            ' The field-name snapshot is taken before the query is opened in design view and is
            ' kept in initFieldTable for FieldTableOK in PreTest; it is reset only in
            ' TestComplete.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            ' Opens the query in design view with edit data mode once it has been selected in the
            ' database window.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            'Final task
            state = My.Component.InitComplete.FinalTasks()
            ' Unlike in Init, the FinalTasks state is checked here, so a non-Ok result is returned
            ' instead of the base result.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return state
            End If


        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw
        Catch e As System.Exception
            ' Uses the same message prefix as Init; only the InitComplete error number tells the
            ' two apart.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_InitComplete_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs an ordered chain of state checks before Test; the first non-Ok state is returned and
    ''' nothing after it runs, so the order decides which problem is reported when several exist.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Try

            Dim state As AssignedUnit.ReadyState

            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            My.Component.ApplicationManager.Activate()

            'verify that the file is opened
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The database must be the copy opened in Init; every later check reads objects from
            ' it.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify that the object exists in the database
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                                        AcObjectType.acTable)
            ' Existence of the table and then the query is checked before their open, activation
            ' and mode state, so a missing object is reported as missing rather than as closed.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify that the object exists in the database
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                        AcObjectType.acQuery)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify that the object is closed
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                       AcObjectType.acQuery)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If


            'Verify that the object is activated

            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                 AcObjectType.acQuery)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If


            ' verify if the mode is not the design mode
            state = My.Component.PreTest.IsInEditMode(False)
            ' A general mode check comes first, then the same mode rule is applied to the table
            ' and then to the query.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            ' verify if the object is opened in design mode instead edit mode 
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                                            AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify if the object is opened in design mode instead edit mode 
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                           AcObjectType.acQuery)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify the type of the query
            state = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                     Dao.QueryDefTypeEnum.dbQSelect)
            ' The query must be a DAO select query; any other query type stops here.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify the source query
            state = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"),
                                                           My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' SourceQueryOK receives both the query and the client table names, tying the query to
            ' that table before its SQL is judged in Test.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'verify if the first field of the table is code
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table against the field names captured in InitComplete; without that
            ' phase, initFieldTable is still the instance created with the field.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

            'final task
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return state
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch e As System.Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Judges the query's SQL through a series of checks; each failing check sets result.Message
    ''' from a resource key and returns Ok, so a wrong answer is signalled through result and never
    ''' through the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        ' A new Result is assigned before anything else, so the caller never sees a previous run's
        ' message or score, even when an exception follows.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))
        Try
            Dim SQLCriteria As String

            Dim dateQuery As Date
            Dim dateCriteria As Date
            'instance of the db     querydefs
            Dim dbSet As Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

            'test - existing of the Group By _ close
            If Not myQuery.hasGroup(dbSet) Then
                ' Without a GROUP BY nothing else is examined, so response A takes priority over
                ' every other response.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'test - number of fields _ close

            Dim listFields As List(Of String)

            listFields = myQuery.getFields(dbSet)
            ' Two or three output fields are accepted; four selected fields, for example, give
            ' response C before any field name is examined.
            If listFields.Count <> 3 And listFields.Count <> 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response C here needs all three to be missing: neither the department nor the
            ' client-code field among the output fields, and the date field name nowhere in the
            ' formatted SQL. Any one of them present is enough to continue.
            If Not listFields.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name")) And
                            Not listFields.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name")) And
       Not myQuery.formatSQLString(dbSet.SQL, False, False).ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Instructions specifics to the Assigned Unit
            'verify that the field departement is not coded
            If (Not myQuery.formatSQLString(dbSet.SQL, False, False).ToLower().Contains(
                                "count" + My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() +
                                "." + My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower() +
                                " as ") And
                Not myQuery.formatSQLString(dbSet.SQL, False, False).ToLower().Contains(
                                "count" + My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower() +
                                " as ")) Or
                myQuery.formatSQLString(dbSet.SQL, True, False).ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower() + ") as") Then
                ' Response D when the formatted SQL has neither count followed by the
                ' table-qualified client code and " as " nor count followed by the bare code and "
                ' as ", or when the other formatting shows the department field directly before ")
                ' as".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the department or client-code field passed the earlier check, so a
            ' missing date field here gives response B rather than C.
            If Not myQuery.formatSQLString(dbSet.SQL, False, False).ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'verify the group by
            If Not myQuery.getGroups(dbSet).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + "." + My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) And
                    Not myQuery.getGroups(dbSet).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) Then
                ' Grouping must be on the department field, either qualified with the client table
                ' or bare, compared in lowercase; otherwise response D.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verify that having not contains the departement
            If myQuery.getHavings(dbSet, False).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) Or
             myQuery.getHavings(dbSet, False).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower()) Then
                ' Either the department or the client-code name appearing in the HAVING text gives
                ' response E.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verify the operator in the condition
            If myQuery.hasOperatorInCondition(dbSet.SQL) Then
                ' Reads the raw SQL rather than the query definition; a true result gives response
                ' G, the same response as a wrong or unparsable date below.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The checks below work on the formatted, lowercased form of this condition text.
            SQLCriteria = myQuery.getSQLCondition(dbSet)
            'verify the Condition
            If Not myQuery.formatSQLString(SQLCriteria, False, False).ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) And
             Not myQuery.formatSQLString(SQLCriteria, False, False).ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + "." +
                                                  My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Then
                ' The condition must mention the date field, bare or qualified with the client
                ' table; otherwise response F.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verify the value of the criteria
            Dim CritereValue As String
            ' Strips the table qualifier and the word where: for a table T and date field D, the
            ' condition "where T.D>=X" becomes "D>=X", and the operators stay in place for the
            ' checks below.
            CritereValue =
                myQuery.formatSQLString(SQLCriteria, False, False).ToLower().Replace(
                    My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + ".", "").Replace(
                        "where", "")

            ' Removing =, < and > and the field name leaves only the date text, so "D>=X" parses X
            ' with a fixed culture object rather than the current culture; any other leftover text
            ' makes TryParse fail, which gives response G.
            If Not Date.TryParse(
                CritereValue.Replace("=", "").Replace("<", "").Replace(">", "").Replace(
                                                                My.Component.Resources.AuResources.GetStringValue(
                                                                    "var_fieldDate_Name").ToLower(),
                                                                ""), New MyCultureInfo(1033), DateTimeStyles.None,
                dateQuery) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The expected date is day 5 of the year and month read from resources; a non-numeric
            ' or out-of-range value throws and surfaces as a Test_Error exception.
            dateCriteria = New Date(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")),
                                    CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 5)
            Dim dateCritereMoinsUn As Date
            ' The day before is needed for the strict form of the condition.
            dateCritereMoinsUn = dateCriteria.AddDays(-1)
            ' Two forms are accepted: "D>=" the expected date, or "D>" the day before with no =
            ' anywhere in the condition. With day 5 expected, "D>=day 5" and "D>day 4" pass.
            ' "D>day 5" fails because ">=" is absent, and "D>=day 4" fails because it contains =;
            ' both give response G.
            If Not ((Date.Compare(dateCriteria, dateQuery) = 0 And
                     Not CritereValue.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() +
                                              ">=") = -1) Or ((Date.Compare(dateCritereMoinsUn, dateQuery) = 0) And
                     Not CritereValue.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() +
                                              ">") = -1 And
                    CritereValue.IndexOf("=") = -1)) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'end user code
            result.Score = 100
            ' Only this path sets Score and the success message.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch e As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_Test_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        ' This is the same Ok state the early returns give, so callers must read result to tell
        ' success from failure.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes what PreInit and Init set up: restores the saved parameters, closes the working copy
    ''' and other files, then runs the final tasks on the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))
        Try

            'verify  the application state
            Dim state As AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still closes the files in the working folder
                ' before that state is returned, and a failed close returns its own state instead.
                ' Any other non-Ok state returns at once without closing anything.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'close all files in the folder WorkingFolder
                    Dim closeFilesState As AssignedUnit.ReadyState
                    closeFilesState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeFilesState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                        Return closeFilesState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return state
            End If

            ' The parameter database is restored before the working file is closed, and the user
            ' parameters after other files are closed; both restores read the userParameters
            ' filled in PreInit.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'close the file
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return state
            End If
            'restore the parameter
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' close the file opened in the JalralorFolder
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return state
            End If

            'Final task
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
            'destroy the instance of commonclass
            initFieldTable = Nothing

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch e As System.Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), e)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU1x6611_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "implementation des methodes de l'interface (IAssignedUnit) "
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

End Class
