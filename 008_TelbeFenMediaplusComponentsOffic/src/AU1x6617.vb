' Drives one graded Access exercise through the plugin's phase overrides PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each of which hands its work to the matching
' My.Component helper. Every phase stops at the first ReadyState that is not Ok and returns it;
' otherwise it returns the base class result. Init copies the exercise database into the working
' folder and opens it. InitComplete records the articles table's field names and opens the update
' query in design view, PreTest checks that this state still holds, and Test reads the query's SQL
' and sets the result. userParameters is filled in PreInit and restored in TestComplete, and
' initFieldArticlesTable is filled in InitComplete and compared in PreTest, so the phases must run
' in this order on the same instance.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.My
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

'<AU id>
Friend Class AU1x6617
    '<Inherits> 
    Inherits AssignedUnitModel

    'Private variables
    Private userParameters As New UserParameters()
    ''' <summary>
    ''' Helper used by PreInit to empty the working folder and by InitComplete to read the articles
    ''' table's field names.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox()
    ''' <summary>
    ''' Field names of the articles table taken in InitComplete, before the trainee edits anything;
    ''' PreTest passes it to FieldTableOK, and it stays empty if InitComplete has not run.
    ''' </summary>
    Private initFieldArticlesTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test to turn the query's SQL into a form fit for the plain substring matching
    ''' done there.
    ''' </summary>
    Private myQuery As New MyQuery()

    '<Interface Method>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property

    '<Interface Properties>
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the base field pioPaths as the component's Paths type; CType throws if
            ' pioPaths holds an object of another type. The indexer is read with the resource key
            ' of the destination file to get the full path of the working database.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '<AssignedUnit method>
    'If the method is not necessary, just delete it here.


#Region "PreInit"
    '<Override>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every debutTrace is matched by a finTrace on each exit path below, including early
        ' returns and rethrows, so the trace stays balanced.
        TraceHelp.debutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Each helper call that returns a ReadyState is checked right away, and the first
            ' state that is not Ok is returned unchanged to the caller.
            Dim readyState As AssignedUnit.ReadyState

            'Call the component init manager.
            readyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            ' Check the application  
            readyState = My.Component.PreInit.IsValidApplication()
            ' Runs only after initAU has succeeded with the unit's Resources.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'empty the working folder if not empty
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Common tasks 
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' SaveRegistryValues has just stored values into the userParameters field, and
            ' SaveParamUser stores more after CommonTasks; TestComplete restores from the same
            ' field, so it must stay an instance field and not become a local.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)


            'Final tasks
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped are rethrown with Throw so that they keep their stack
            ' trace and are not wrapped a second time.
            TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            ' Any other exception is wrapped with a French message naming the class, gets this
            ' phase's error number and is logged through Trace.TraceError before it is thrown.
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class then decides the final
        ' state of the phase.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    '<Override>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.debutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them on every exit path.
        Dim MyFolderInfos As FolderInfos
        Dim MyfileInfos As FileInfos
        Try
            Dim readyState As AssignedUnit.ReadyState

            ' Common tasks for all test components(application)
            readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Init.CommonTasks gets the unit's own resource set, and a state that is not Ok skips
            ' the file copy entirely.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            'copy the working file in the trainee working folder
            MyFolderInfos = New FolderInfos
            MyFolderInfos.SourceFolder = Paths.SourceFilePath
            MyFolderInfos.DestinationFolder = Paths.WorkingFolder
            ' The destination name comes from the key File_DestinationName_1, and the same key is
            ' used as the Paths index to open, check and close the working file, so these must
            ' stay in step.
            MyfileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            MyFolderInfos.FileInfosList.Add(MyfileInfos)
            ' Copies the source file from SourceFilePath into WorkingFolder under the destination
            ' name; PreInit has already emptied that folder.
            FileSystem.fileCopy(MyFolderInfos, False)

            'Open the file 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'final tasks
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit, including the early return and both rethrows.
            MyfileInfos = Nothing
            MyFolderInfos = Nothing
        End Try

        TraceHelp.finTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    '<Override>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.debutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim readyState As AssignedUnit.ReadyState

            ' The InitComplete common tasks must succeed before the query and table are touched.
            readyState = My.Component.InitComplete.CommonTasks()

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            'User Tasks 
            'select the Query
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), True)

            'get fields in array
            initFieldArticlesTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)

            'open the Query in design View
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            ' By now the update query has been selected, the articles table's field names have
            ' been captured into initFieldArticlesTable and the query is open in design view for
            ' the trainee; FinalTasks is then checked like the other steps.
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    '<Override>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check below is a precondition for Test, which reads the query through CurrentDb and
        ' so needs the working database open.
        TraceHelp.debutTrace(Me.GetType.ToString, "PreTest")


        Try
            Dim readyState As AssignedUnit.ReadyState

            ' Common tasks for all test components(application)
            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Activates the application before the checks below inspect its open objects.
            My.Component.ApplicationManager.Activate()

            'Check if the working database file is opened
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Compares what is open against the working database path taken from Paths, the same
            ' path Init opened.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            'Check if the access Query object is present
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), AcObjectType.acQuery)
            ' Checks in order that the query exists, is open and is active; each step assumes the
            ' one before it passed.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Check if the access query object is open
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Check if the access query object is activated
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Check if it is not Editable
            readyState = My.Component.PreTest.IsInEditMode(False)
            ' The False argument is passed on as is; a state that is not Ok from IsInEditMode
            ' stops the test here.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Check if it is object is valid
            ' object table articles
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            ' Both the articles table and the update query must pass IsValidMode before the field
            ' list is compared.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            'object query maj
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'check if the field target field present
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), initFieldArticlesTable)
            ' Compares the table's current fields with the snapshot from InitComplete.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Final tasks
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException

            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    '<API Reference="1.0" />
    '<Override>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Created before the Try so that the caller always gets a Result object back, whatever
        ' path is taken; Score is left untouched unless every check passes.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.debutTrace(Me.GetType.ToString, "Test")

        Try
            'Query 
            Dim qryDef As QueryDef
            ' The query is looked up by name in the DAO QueryDefs collection of the current
            ' database; if the name is missing, the error is wrapped below as a Test error.
            qryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"))
            'Query is an Update Query 
            If qryDef.Type <> QueryDefTypeEnum.dbQUpdate Then
                ' A wrong answer is reported through result.Message while the phase still returns
                ' Ok; ReadyState only signals whether the test could run.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Query String
            Dim currentQuery As String
            ' Lowercased here, and every resource name below is lowercased too, so the matching
            ' ignores case; spaces are also removed before each Contains.
            currentQuery = myQuery.formatSQLString(qryDef.SQL, False, False).ToLower()

            'Check if field from table (table and colonne) 
            If Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=") And Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=") Then
                ' Response A is given when neither the field name followed by "=" nor the table
                ' name, ".", field name and "=" appears. With table T and field F, "SET T.F =
                ' T.F*0.95" becomes "sett.f=t.f*0.95", which contains "f=".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Check if the modificator is correct 
            If Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=" & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95") And Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=" & My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95") And Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower) And Not currentQuery.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower) Then
                ' Four forms are accepted: F=F*0.95, F=T.F*0.95, F=0.95*F and F=0.95*T.F, all
                ' matched after spaces are removed. For example "SET T.F = 0.95 * T.F" gives
                ' "sett.f=0.95*t.f", which contains "f=0.95*t.f". Any other spelling, such as
                ' F*95/100, gets response B.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' The full score is set only when the query is an update query and one of the four
            ' accepted expressions is present.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try

        TraceHelp.finTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function
#End Region

#Region "TestComplete"
    '<Override>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.debutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As AssignedUnit.ReadyState

            ' Clean-up starts with the common tasks, and their state decides whether the full
            ' clean-up runs.
            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, the files in the working folder are still
                ' closed. The close state is returned if it is not Ok; otherwise the original
                ' state is returned.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeState As AssignedUnit.ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If

                End If
                TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'Close other files
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' By this point the database parameters have been restored and the working file
            ' closed; the remaining user parameters are restored only after the other files close
            ' with Ok.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Close the application and the file if they have been started by the AU 
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Closes whatever is still open in the working folder before finalTasks works on that
            ' folder.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'final tasks , delete the backup file
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6617_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every clean-up step has succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Each phase's catch block puts its own value from this enum into ErrorNumber, so the number
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6617_PreInit_Error = 44507333
        AU1x6617_Init_Error = 44507334
        AU1x6617_InitComplete_Error = 44507335
        AU1x6617_PreTest_Error = 44507336
        AU1x6617_Test_Error = 44507337
        AU1x6617_TestComplete_Error = 44507338
    End Enum

End Class
