' Runs one graded exercise on a Microsoft Access database through the plug-in's phases. PreInit
' prepares the working folder and saves user and registry settings. Init copies a source database
' into the working folder and opens it. InitComplete records the client table's fields and opens
' the client query in design view. PreTest checks that the database is still in a state that can
' be graded, and Test grades the query's WHERE condition. TestComplete restores the saved settings
' and closes files; userParameters is the state carried from PreInit to TestComplete, and
' initFieldTable is the state carried from InitComplete to PreTest.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Friend Class AU1x8606
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by the save calls in PreInit and read back by the restore calls in TestComplete. The
    ''' same instance must therefore live across every phase of one run.
    ''' </summary>
    Private userParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared helper used in PreInit to empty the working folder and in InitComplete to list the
    ''' client table's fields.
    ''' </summary>
    Private common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Empty until InitComplete fills it with the client table's field names. PreTest then passes
    ''' it to FieldTableOK as the reference list.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Used by Test, as myquery, to extract and normalise the query's WHERE condition and to split
    ''' it into criteria.
    ''' </summary>
    Dim myQuery As New Tools.MyQuery
    ''' <summary>
    ''' One error number per phase, in consecutive values. Each is set on the
    ''' WindowsApplicationException that the matching phase builds when it wraps an unexpected
    ''' exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8606_preinit_error = 74685648
        AU1x8606_init_error = 74685649
        AU1x8606_initcomplete_error = 74685650
        AU1x8606_pretest_error = 74685651
        AU1x8606_test_error = 74685652
        AU1x8606_testcomplete_error = 74685653
    End Enum

    ''' <summary>
    ''' Retourne le GUID de la classe ( Constante à modifier en fonction de la classe )
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Phases read WorkingFolder and SourceFilePath from it, and Item with a
    ''' resource key to get the full path of the copied database.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Phase de pré-initialisation de l'unité : 
    ''' - Tâches spécifiques à cette unité
    ''' - Tâches communes à toutes les unités où l'ont retrouve de 
    ''' copie de fichier exemple, de copie de la base de registre...
    ''' </summary>
    ''' <returns>Retourne un ReadyState pour indiquer si l'unité est prête à passer à la phase d'initialisation</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Each debutTrace is paired with a finTrace on every exit path below (early return,
        ' rethrow and normal end), so the trace entries stay balanced.
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "PreInit")
        Try
            ' Every helper result is checked in turn. The first one that is not Ok is returned
            ' unchanged, so none of the later setup steps run.
            Dim myreadystate = My.Component.PreInit.InitAu(resources)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreInit")
                Return myreadystate
            End If
            'specific to the database (access version)
            myreadystate = My.Component.PreInit.IsValidApplication()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreInit")
                Return myreadystate
            End If
            ' Clears the working folder before anything is saved or copied. Init later copies the
            ' database into this same folder.
            common.emptyTheFolder(paths.WorkingFolder)
            ' Saves state into userParameters before the common and final tasks run. TestComplete
            ' restores it from the same object through RestoreParamDatabase and RestoreParamUser.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_preinit_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreInit")
        ' The base implementation's ReadyState is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d'initialisation de l'unité
    ''' </summary>
    ''' <returns>Retourne un ReadyState pour indiquer si l'unité est prête à passer à la phase suivante</returns>
    Public Overrides Function Init() As ReadyState
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "Init")
        Try
            ' Init CommonTasks gets its own resource object, while PreInit received resources. A
            ' non-Ok result stops the copy and open steps.
            Dim myreadystate = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Init")
                Return myreadystate
            End If
            Dim FolderInfo As Client.Plugin.Base.Component.FolderInfos
            Dim FileInfo As Client.Plugin.Base.Component.FileInfos
            ' The source folder comes from SourceFilePath and the destination is the working
            ' folder that PreInit emptied.
            FolderInfo = New Client.Plugin.Base.Component.FolderInfos
            FolderInfo.SourceFolder = Paths.SourceFilePath
            FolderInfo.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names are both read from resources, so one FileInfos
            ' entry describes a copy with a possible rename.
            FileInfo = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfo.FileInfosList.Add(FileInfo)

            ' The copy must finish before the next line, because the open call reads the
            ' destination path of the copied file.
            Client.Plugin.Base.Component.FileSystem.fileCopy(FolderInfo)
            ' paths.Item is keyed by the same resource key, File_DestinationName_1, used for the
            ' destination name, so it resolves to the copied file in the working folder.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(paths.Item("File_DestinationName_1"))
            My.Component.Init.FinalTasks()
        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "Init")
            Throw newEx
        End Try
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Phase d'initialisation post-lancement de l'aide
    ''' </summary>
    ''' <returns>Retourne un ReadyState pour indiquer si l'unité est prête à passer à la phase suivante</returns>
    Public Overrides Function InitComplete() As ReadyState
        ' This phase runs after the target application is launched and prepares the screen the
        ' user starts from.
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "InitComplete")
        Try
            Dim myreadystate = My.Component.InitComplete.CommonTasks()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "InitComplete")
                Return myreadystate
            End If
            ' Selects the client query first, then captures the table fields, then opens the
            ' query. The field list is read before the user can edit anything.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery,
                                                                            My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)
            ' The table's field names at this point become the reference that PreTest's
            ' FieldTableOK check uses to detect changes to the table.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            ' Opens the client query in design view with edit mode, which is the view the exercise
            ' is done in.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                                                                        Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            ' Unlike PreInit and Init, the final tasks' ReadyState is checked here. A non-Ok
            ' result is returned instead of the base result.
            myreadystate = My.Component.InitComplete.FinalTasks()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "InitComplete")
                Return myreadystate
            End If
        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Phase de pré - test : vérifie que le document de travail est créé. 
    ''' Ouvre au préalable l'application cible au premier plan
    ''' </summary>
    ''' <returns>Un ReadyState Success si le document de travail est bien créé</returns>
    Public Overrides Function PreTest() As ReadyState
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            Dim myreadystate = My.Component.PreTest.CommonTasks()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' The application is brought forward before any check runs. The checks then run in a
            ' fixed order and stop at the first result that is not Ok.
            My.Component.ApplicationManager.Activate()
            ' Confirms that the open database is the copied working file at the keyed path before
            ' any object inside it is inspected.
            myreadystate = My.Component.PreTest.IsDatabaseOpened(paths.Item("File_DestinationName_1"), paths)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' Both the client table and the client query must exist before their open state, mode,
            ' type or fields are checked.
            myreadystate = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            myreadystate = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' The query must be open and then the active object, so the later mode and structure
            ' checks apply to the object the user is working in.
            myreadystate = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            myreadystate = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If


            ' Passes False to IsInEditMode; any result that is not Ok stops PreTest here.
            myreadystate = My.Component.PreTest.IsInEditMode(False)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If


            ' IsValidMode is called for the table and then for the query, each with its own Access
            ' object type.
            myreadystate = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            myreadystate = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' The query must still be a select query (dbQSelect) for Test's WHERE-clause grading
            ' to apply.
            myreadystate = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' The query's source must be the client table, and the query must contain both the
            ' date field and the town field that Test's conditions refer to.
            myreadystate = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            myreadystate = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If
            myreadystate = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If


            ' Compares the table's current fields with the list captured in InitComplete. If
            ' InitComplete did not run, the list is still the empty one from the field
            ' initializer.
            myreadystate = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

            ' Only when every check above is Ok does execution reach the base PreTest.
            myreadystate = My.Component.PreTest.FinalTasks()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
                Return myreadystate
            End If

        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré-test de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_pretest_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Phase de test. Valide l'unité.
    ''' </summary>
    ''' <returns>Un ReadyState Success ; le résultat du test est placé dans result</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' result is replaced before anything else, so a caller always gets a fresh object even
        ' when an exception follows. Score is set only on the final success path.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "Test")
        Try
            ' AU1x8606-P2-C5-A
            Dim querydef0 As Microsoft.Office.Interop.Access.Dao.QueryDef
            ' Reads the query definition through DAO from the current database. This is the same
            ' query that PreTest checked for existence, type and source.
            querydef0 = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
            ' The raw condition is extracted and normalised once. Every later check works on this
            ' string or on the criteria split from it.
            Dim sqlcondition As String = myquery.formatSQLString(myquery.getSQLCondition(querydef0), False, False)

            ' Builds the first day of the configured month. CInt on a non-numeric resource, or a
            ' month outside 1 to 12, throws and is wrapped as the test error.
            Dim DateBefore As New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")),
                                           CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 1)
            ' Access-style date literal in month/day/year order with no zero padding. For month 3
            ' of year Y it is #3/1/Y#. The expected texts below match only a normalised condition
            ' written the same way.
            Dim DateStringBefore As String = "#" & DateBefore.Month.ToString & "/" & DateBefore.Day.ToString & "/" & DateBefore.Year.ToString & "#"
            ' One day before the first of the month, used by the strict greater-than forms. For
            ' month 3 this is the last day of February of year Y; for month 1 it becomes
            ' #12/31/(Y-1)#.
            DateBefore = DateBefore.AddDays(-1)
            Dim OneDayStringBefore As String = "#" & DateBefore.Month.ToString & "/" & DateBefore.Day.ToString & "/" & DateBefore.Year.ToString & "#"
            ' The upper bound is the 15th of the same month, giving #3/15/Y# for month 3.
            Dim DateAfter As New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")),
                                          CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 15)
            Dim DateStringAfter As String = "#" & DateAfter.Month.ToString & "/" & DateAfter.Day.ToString & "/" & DateAfter.Year.ToString & "#"
            ' One day after the 15th, used by the strict less-than forms. For month 3 this gives
            ' #3/16/Y#.
            DateAfter = DateAfter.AddDays(1)
            Dim OneDayStringAfter As String = "#" & DateAfter.Month.ToString & "/" & DateAfter.Day.ToString & "/" & DateAfter.Year.ToString & "#"

            'A : Response A needs one more filter: the town criteria
            If (sqlcondition.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """") = -1) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If
            'check whether sqlcondition contains only parameters : code,addresse,name,cp,...
            Dim Criterias As List(Of String()) = myquery.getCriteriasInCondition(sqlcondition)
            '------------------------------------------------------------------------------------------------------------------------
            'B : Response B check whether sqlcondition contains only parameters : code,addresse,name,cp,...
            '------------------------------------------------------------------------------------------------------------------------
            For Each Criteria In Criterias
                ' A substring match on lowercased text. Any criterion mentioning one of these
                ' seven client fields selects response B, and the loop stops at the first one
                ' found.
                If (Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Or
                Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower)) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.enuReadyState.Ok)
                End If
            Next
            '------------------------------------------------------------------------------------------------------------------------
            'C A condition with town = twon
            '------------------------------------------------------------------------------------------------------------------------
            Dim Counter As Long = 0
            ' Counts the criteria whose text contains the town field name. Check A only proved
            ' that the expected town test appears somewhere in the condition.
            For Each Criteria In Criterias
                If (Criteria(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower)) Then
                    Counter += 1
                End If
            Next
            ' A second criterion on the town field gives response A again, even though the
            ' required town test is present.
            If Counter > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If
            '------------------------------------------------------------------------------------------------------------------------
            'E We surely find an operator or a condition
            '------------------------------------------------------------------------------------------------------------------------
            For Each Criteria In Criterias
                ' Any criterion joined with "or" rules out the expected three-part condition, so
                ' it gets the SRF response before the count is checked.
                If Criteria(0).ToLower = "or" Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New ReadyState(ReadyState.enuReadyState.Ok)
                End If
            Next
            'If count > 3 then there is an "or"
            If Criterias.Count <> 3 Then
                ' The condition must split into exactly three criteria: the town test and two date
                ' bounds, or whatever split getCriteriasInCondition gives for the forms below.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If
            ' The second and third criteria must both be joined with "and". The operator of the
            ' first criterion is never checked.
            If Criterias(1)(0).ToLower <> "and" Or Criterias(2)(0).ToLower <> "and" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If
            '------------------------------------------------------------------------------------------------------------------------
            'D two condition for the period (Generic way)
            '------------------------------------------------------------------------------------------------------------------------
            sqlcondition = sqlcondition.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where ", "")
            ' T1 accepts the closed range: date >= the 1st and date <= the 15th. The town test may
            ' come first or last, and the two bounds may appear in either order, giving four exact
            ' texts.
            Dim T1 As Boolean = (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """"))
            ' T2 accepts an inclusive start and an exclusive end: date >= the 1st and date < the
            ' 16th. It uses the same four orderings as T1.
            Dim T2 As Boolean = (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """"))
            ' T3 accepts an exclusive start and an inclusive end: date > the last day of the
            ' previous month and date <= the 15th. It uses the same four orderings.
            Dim T3 As Boolean = (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """"))
            ' T4 accepts both bounds exclusive. The DateSrf test that follows accepts BETWEEN with
            ' its bounds in either order, with the town test placed before or after it.
            Dim T4 As Boolean = (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore)) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) Or
           (sqlcondition.ToLower =
(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & OneDayStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & OneDayStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """"))
            '------------------------------------------------------------------------------------------------------------------------
            'Generic way
            '------------------------------------------------------------------------------------------------------------------------
            Dim DateSrf As Boolean = (sqlcondition.ToLower =
                (My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & DateStringBefore & " and " & DateStringAfter)) Or
                                        (sqlcondition.ToLower =
                (My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & DateStringAfter & " and " & DateStringBefore)) Or
                                        (sqlcondition.ToLower =
                (My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & DateStringBefore & " and " & DateStringAfter & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")) Or
                                        (sqlcondition.ToLower =
                (My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & DateStringAfter & " and " & DateStringBefore & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """"))

            'F: we find a condition on Date but it's not the one we sould have (Wrong date)
            If (Not T1 And Not T2 And Not T3 And Not T4 And Not DateSrf) Then
                ' None of the accepted texts matched exactly, so a date condition with other
                ' bounds, other spacing or other literals gets the SRF response.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If
            '------------------------------------------------------------------------------------------------------------------------
            result.Score = 100
            ' Only this path sets a score. Every earlier branch returns Ok with a response message
            ' and leaves Score as the new Result left it.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase du test de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test")
            Throw newEx
        End Try
        ' Every branch of Test that finishes without throwing returns Ok. Callers must read the
        ' outcome from result, not from the ReadyState.
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Phase de post test :  réinitialise la base de registre à son état précédent.
    ''' Si passAu ferme le document de travail et réinitialise les paramètres utilisateurs
    ''' </summary>
    ''' <returns>Un ReadyState Success si réussite</returns>
    Public Overrides Function TestComplete() As ReadyState
        tools.traceHelp.debutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            ' When the common tasks fail, the restore and close steps below are skipped.
            Dim myreadystate = My.Component.TestComplete.CommonTasks()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                ' A None state still triggers a cleanup of the files in the working folder. If
                ' that cleanup also fails, its own state is returned in place of the original one.
                If (myreadystate.readyState = ReadyState.enuReadyState.None) Then
                    Dim closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(paths.WorkingFolder)
                    If (closeResult.readyState <> ReadyState.enuReadyState.Ok) Then
                        tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

            ' Restores what PreInit saved in userParameters, then closes the copied database found
            ' under the same keyed path that Init opened.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(paths.Item("File_DestinationName_1"), paths)
            ' Only the results of CloseOtherFiles and CloseAllFilesInJalralorFolders can stop this
            ' phase early; the other steps report failure only by throwing.
            myreadystate = My.Component.TestComplete.CloseOtherFiles()
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

            ' User parameters are restored only after the working file and the other files are
            ' closed.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' The working folder's files are closed last, before finalTasks receives that same
            ' folder.
            myreadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(paths.WorkingFolder)
            If (myreadystate.readyState <> ReadyState.enuReadyState.Ok) Then
                tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
                Return myreadystate
            End If
            My.Component.TestComplete.finalTasks(paths.WorkingFolder)
        Catch wae As WindowsApplicationException
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                    + MyBase.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8606_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        tools.traceHelp.finTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
