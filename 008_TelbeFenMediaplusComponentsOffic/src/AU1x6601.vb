' Sets up and grades an Access exercise in which the trainee builds a select query on the clients
' table, running it through the AssignedUnitModel phases from PreInit to TestComplete. PreInit
' validates the application and passes userParameters to the saving helpers. Init copies the
' exercise database into the working folder and opens it. InitComplete records the clients table's
' field list in initFieldTable, which PreTest compares against, so InitComplete must run before
' PreTest. Test grades the current query, and TestComplete passes the same userParameters instance
' to the restore helpers before closing files. In every phase a non-Ok helper state returns early;
' a WindowsApplicationException is rethrown as is, and any other exception is wrapped with that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Every phase pairs DebutTrace on entry with FinTrace on each exit path, including early returns
''' and both catch blocks, so trace output stays balanced.
''' </summary>
Friend Class AU1x6601
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter casts with CType, so Nothing comes
    ''' back as Nothing; the setter writes straight into pioPaths, so the base class and this class
    ''' see one value.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Six consecutive numbers, one per phase. A phase's number is set only on the exception built
    ''' in its generic catch; a WindowsApplicationException from deeper code keeps whatever number
    ''' it already carries.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6601_PreInit_Error = 44507237
        AU1x6601_Init_Error = 44507238
        AU1x6601_InitComplete_Error = 44507239
        AU1x6601_PreTest_Error = 44507240
        AU1x6601_Test_Error = 44507241
        AU1x6601_TestComplete_Error = 44507242
    End Enum

    ''' <summary>
    ''' This one instance is handed to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit,
    ''' and later to RestoreParamDatabase and RestoreParamUser in TestComplete, so it must live for
    ''' the whole run of this object.
    ''' </summary>
    Private userParameters As New Tools.UserParameters

    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the clients table's field names.
    ''' PreTest's FieldTableOK compares against it, so if InitComplete has not run it still holds
    ''' the empty list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Used only by Test to read the tables, fields, criteria, sort and grouping of the trainee's
    ''' query.
    ''' </summary>
    Private myQuery As New Tools.MyQuery

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Early-return pattern used throughout: when a helper reports anything other than Ok,
            ' its ReadyState goes back to the caller unchanged, and the remaining steps are
            ' skipped.
            Dim r = My.Component.PreInit.initAU(Me.Resources)
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return r
            End If

            ' Runs only after initAU succeeded, so the application check never sees unloaded
            ' resources.
            r = My.Component.PreInit.IsValidApplication()
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return r
            End If

            ' empty the working folder
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' save the cu parameters
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)

            ' common tasks
            My.Component.PreInit.CommonTasks()

            ' save the user parameters
            My.Component.PreInit.SaveParamUser(Me.userParameters)

            ' final tasks
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch wea As WindowsApplicationException
            'Une erreur est déjà survenue sur un niveau plus bas,
            'elle est donc juste monter sur le niveau du dessus
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the same exception object, keeping its ErrorNumber, message
            ' and stack trace.
            Throw
        Catch ex As Exception
            'Ici on catch les erreurs innattendu par une plus global de l'appli
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The original exception is kept as the inner exception, and the enum value tags which
            ' phase failed.
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_PreInit_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wa
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded without an early return, so the base
        ' implementation decides the final state.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on every exit path.
        Dim fis As Base.Component.FolderInfos
        Dim fi As Base.Component.FileInfos
        Try

            ' common tasks
            Dim r = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' No file is copied or opened if the common init tasks report a non-Ok state.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return r
            End If

            ' set the path for the working folder
            fis = New Base.Component.FolderInfos()
            ' The copy goes from the exercise source location into the working folder, so the
            ' trainee always edits a fresh copy.
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names come from resources. The destination key
            ' "File_DestinationName_1" is the same key later given to Paths.Item here and in
            ' PreTest and TestComplete.
            fi = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            fis.FileInfosList.Add(fi)
            ' The copy must finish before OpenCurrentDatabase below, which opens the destination
            ' file.
            Base.Component.FileSystem.FileCopy(fis, False)

            ' open the database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            ' Runs only after the database was opened without an exception.
            My.Component.Init.FinalTasks()

        Catch wea As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_Init_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wa
        Finally
            ' Finally runs on normal completion, early return and rethrow alike, releasing both
            ' references.
            fi = Nothing
            fis = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim r = My.Component.InitComplete.CommonTasks()
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return r
            End If

            ' The third argument of DoCmd.SelectObject selects the table in the database window.
            ' The name comes from the base resources through GetBaseStringValue, unlike the
            ' unit-level GetStringValue calls elsewhere.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)

            ' get the list of the fields of tableClients
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' final tasks
            r = My.Component.InitComplete.FinalTasks()
            ' The initFieldTable snapshot taken just above stays in place even when FinalTasks
            ' returns a non-Ok state.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return r
            End If

        Catch wea As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_InitComplete_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wa
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only after both CommonTasks and FinalTasks returned Ok.
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim r = My.Component.PreTest.CommonTasks()
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' The Access application is activated before any state check, so the checks below run
            ' against the active instance.
            My.Component.ApplicationManager.Activate()

            ' check if the database is open
            r = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            ' Checks that the copied database, located through the same "File_DestinationName_1"
            ' key as in Init, is the one open.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' is tableClients exist
            r = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' The clients table must exist before its mode and fields are checked below.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' is the database in edit mode
            r = My.Component.PreTest.IsInEditMode(False)
            ' False is passed through to IsInEditMode unchanged; a non-Ok result stops the checks
            ' here.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' is one object already selected
            r = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' The clients table itself goes through IsValidMode before any query is considered.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' is same view
            ' dans ce type d'exercice, la requete doit être selectionnée
            If My.Component.ApplicationManager.Application.CurrentObjectType = AcObjectType.acQuery Then

                ' This second check runs only when the current object is a query, and it uses that
                ' query's own name and type. For any other current object type the step is
                ' skipped.
                r = My.Component.PreTest.IsValidMode(My.Component.ApplicationManager.Application.CurrentObjectName, My.Component.ApplicationManager.Application.CurrentObjectType)
                If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return r
                End If

            End If

            ' is tableClients is not modified
            r = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Me.initFieldTable)
            ' Compares the clients table's current fields with the snapshot from InitComplete, so
            ' a table whose fields changed after setup stops the test from running.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

            ' final tasks
            r = My.Component.PreTest.FinalTasks()
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If

        Catch wea As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_PreTest_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wa
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed, so the base implementation gives the final state.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Every graded outcome, pass or fail, returns ReadyState Ok, because a wrong answer is not
    ''' an error. Checks run in a fixed order and the first failure sets the message and
    ''' returns. Only a full pass sets Score; result is replaced on every call.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState

        result = New Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' is Query selected
            If My.Component.ApplicationManager.Application.CurrentObjectType <> AcObjectType.acQuery Then
                ' No query is active, so there is nothing to grade; the message is the same G
                ' message as for an unsaved query.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'is Query saved 
            Dim objectState As Integer = CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, My.Component.ApplicationManager.Application.CurrentObjectType, My.Component.ApplicationManager.Application.CurrentObjectName))
            ' SysCmd returns the state as bit flags: with acObjStateOpen = 1, acObjStateDirty = 2
            ' and acObjStateNew = 4, a saved open query gives 1 and passes, 5 gives 5 And 4 = 4
            ' and fails, and 3 (open with unsaved edits) passes because the dirty bit is not
            ' tested.
            If objectState = 0 OrElse (objectState And CInt(AcObjState.acObjStateNew)) <> 0 Then
                ' Access reports an object state of 0 when it knows no open object by that
                ' name, so the current query is treated as not saved.
                ' A new query that was never saved has the acObjStateNew bit.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'is Query in Design View
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(My.Component.ApplicationManager.Application.CurrentObjectName).CurrentView <> AcCurrentView.acCurViewDesign Then
                ' The view is read from the AllQueries entry for the current object name; any view
                ' other than Design gets message A.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' is query type
            Dim query As Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.ApplicationManager.Application.CurrentObjectName)
            ' The QueryDef is looked up under the same current object name; action queries such as
            ' update or append, and any other non-select type, get message H.
            If query.Type <> Dao.QueryDefTypeEnum.dbQSelect Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' is one table only
            Dim tablesList = myQuery.getTables(query)
            ' An empty table list means the query has no source table, which gets its own message
            ' B, separate from the wrong-table case.
            If tablesList.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Exactly one table is required, and names are compared after ToLower on both sides,
            ' so only case differences are ignored. A query on the clients table plus one other
            ' table fails here with C even though one name matches.
            If tablesList.Count <> 1 OrElse tablesList(0).ToLower <> My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' list of the fields
            Dim fieldsList = myQuery.getFields(query)
            ' The count is checked before the names, so a query with the six expected fields plus
            ' a seventh fails here with D and never reaches the name comparison.
            If fieldsList.Count <> 6 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Expected field names, all read from resources, in the order they are passed to
            ' compareFieldsList.
            Dim listName As New List(Of String)

            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name"))
            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name"))
            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name"))
            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name"))
            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            listName.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldDateContact_Name"))
            ' compareFieldsList returns an empty string when the lists agree; any other text
            ' describes the mismatch.
            Dim errors = myQuery.compareFieldsList(fieldsList, listName)

            ' compare the list of the field 
            If errors <> "" Then
                ' The mismatch text from compareFieldsList replaces the "#1" placeholder inside
                ' the E message, so the trainee sees which fields differ.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E").Replace("#1", errors)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' has sort, group or criteria
            If myQuery.hasCondition(query) = True _
               Or myQuery.hasSort(query) = True _
               Or myQuery.hasGroup(query) = True _
            Then
                ' Or, not OrElse, joins the three conditions, so hasCondition, hasSort and
                ' hasGroup all run even when the first is True; any one being True gives message
                ' F.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only place Score is set. Every earlier return leaves Score at the default of the
            ' Result created on entry.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wea As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_Test_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wa
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Passing and failing both end with an Ok state here; the grade is carried in result, not
        ' in the return value.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim r As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks triggers closing the files in the working folder
                ' before returning. If that close fails, its state is returned instead of r. Any
                ' other non-Ok state returns r without closing anything.
                If r.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Every non-Ok CommonTasks outcome ends the phase here, so the restore and close
                ' steps below run only after an Ok.
                Return r
            End If

            ' Set the databaseParameters of the TestComplete mode
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            ' Close the file with the trainees answers
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            ' Close files which aren't into the Jalralor folder
            r = My.Component.TestComplete.CloseOtherFiles()
            ' Database parameters are restored and the working file is closed before other files
            ' are closed, and user parameters are restored only after that succeeds.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return r
            End If

            ' Set the userParameters the TestComplete mode
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            ' Close files that are opened into the Jalralor folder
            r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' The working folder's files are closed after RestoreParamUser, the same close that
            ' the None branch above performs early.
            If r.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return r
            End If

            ' Receives the working folder, the same folder PreInit emptied and Init copied into.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch wea As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wa As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wa.ErrorNumber = enuExceptionNumber.AU1x6601_TestComplete_Error
            Trace.TraceError("Error : " & wa.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wa
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Every restore and close step completed, so the base implementation gives the final
        ' state.
        Return MyBase.TestComplete

    End Function

End Class
