Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Friend Class AU1x8605
    Inherits AssignedUnitModel

    ''' <summary>
    ''' This holds the learner's original settings from PreInit until TestComplete restores them.
    ''' The same instance must survive across all stages, or the restore would write back empty
    ''' values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' This stays an empty list until InitComplete fills it. PreTest compares the table against it,
    ''' so the snapshot must be taken before the learner can change the table.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    Private myQuery As New Tools.MyQuery

    ''' <summary>
    ''' This property return/set the current path informations
    ''' </summary>
    ''' <remarks>
    ''' This property is very important, but everything since the pre-init
    ''' </remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' This reads the base class's pioPaths through a shadowing property, so code that
            ' reaches Paths through the base type does not go through this accessor.
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' This property is obligatory.
    ''' This property is a guid that is used to differentiate the assigned units.
    ''' Each Assigned Unit must contain a unique guid.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>To generate your GUID, use the windows guidgen.exe tool, put it in the registry format (with braces) 
    ''' and remove the braces and hyphen after copy paste those in the code below.</remarks>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' This methods is the pre initialisation of the Assigned Unit
    ''' while the application has not be created.
    ''' The aim of the method is to store in the registry some values,
    ''' parameters thanx to the tool component. By these way, we manage the
    ''' opening, closing, utilisation of the file before, during and after the
    ''' course.
    ''' This method is called once in a course, in the pre initialization stage
    ''' </summary>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '' Call the PreInit's tool component to make differnt action
            Dim toResultPreInit As AssignedUnit.ReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            '' If the answer of the component is not looking for, we call again the Plugin
            If toResultPreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return toResultPreInit
            End If

            '' Call the PreInit's tool component to verify if its the same application than running
            toResultPreInit = My.Component.PreInit.IsValidApplication()
            '' If the answer of the component is not looking for, we call again the Plugin
            If toResultPreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return toResultPreInit
            End If

            '' Empty the content of the working folder of FormationOffice
            common.emptyTheFolder(Paths.WorkingFolder)

            '' Call the PreInit's tool component to save registry values in "userParameters" variable
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '' Call the PreInit's tool component to make common tasks done in preinit()
            My.Component.PreInit.CommonTasks()

            '' Call the PreInit's tool component to modify registry values in order to configure the application working with FormationOffice
            My.Component.PreInit.SaveParamUser(userParameters)

            '' Call the PreInit's tool component to make final tasks of preInit()
            My.Component.PreInit.FinalTasks(userParameters)

        Catch pException As Exceptions.WindowsApplicationException
            ' Exceptions that already carry their own error number are rethrown unchanged, keeping
            ' their stack trace. Anything else is wrapped below with this stage's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_preinit_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        End Try

        '' Call the trace help's component, ending of preinit()
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' This methods is the initialisation of the Assigned Unit
    ''' while the application has just be created, but no file has yet be open.
    ''' The aim of the method is to open the file, or to create it, while you
    ''' respecting the directives you have find in "the AU1x8605-01-Init" document.
    ''' This method is called only once in a course, in the initialization stage
    ''' </summary>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim toFile As Base.Component.FileInfos
        Try
            ' Call the Init's tool component to make common tasks done in init()
            Dim toResultInit As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' If the answer of the component is not looking for, we call again the Plugin
            If toResultInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return toResultInit
            End If

            ' Copy and rename file -> ##working## ----------------------------------------------------
            '' Declare the variable "toSource" with type FolderInfos
            '' It contains informations about the source and destination folder.
            ''
            '' Affect to the property ".sourceFolder" of this variable,
            '' the value of the "SourceFilePath" path (defined in the pre init).
            ''
            '' Affect to the property ".destinationFolder" of this variable, 
            '' the value contained in "WokingFolder" path (defined in the pre init).
            '
            ' Declare the variable "toFile" with type FileInfos, in order to add informations at the ".FileInfosList" variable.
            ' And use the GetStringValue method to obtain values of file's name.
            ' Add the variable "toFile" in the ".FileInfosList" of the previous variable "toSource".
            '
            ' Call the FileCopy of the component "FileSystem" in order to copy the Source with the right name in a working repertory.
            ' The FileCopy method copy the file named by informations of the FolderInfos in argument (toSource).
            ' The 2nd parameter of the method indicate if the Initial file must be replaced.
            ' For more informations about values of the 2nd parameter, see the enumFileCopyInitialFile in the FileSystemClass from the component Base.
            ' ---------------------------------------------------------------------------------------------------

            ' Tools from the components FileSystem, functions to execute the copy.
            Dim toSource As New Base.Component.FolderInfos
            toSource.SourceFolder = Paths.SourceFilePath
            toSource.DestinationFolder = Paths.WorkingFolder
            toFile = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            toSource.FileInfosList.Add(toFile)

            ' The copy must finish before the file is opened below. Any copy failure reaches the
            ' generic catch and is reported as an init error.
            Base.Component.FileSystem.FileCopy(toSource, False)

            ' Open file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase((Paths("File_DestinationName_1")), False, "")

            ' Call the helper of the tools Init to make final tasks in init().
            My.Component.Init.FinalTasks()

        Catch pException As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_init_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        Finally
            toFile = Nothing
        End Try
        ' Call the trace help's component, ending of init()
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' This methods is called when the Assigned Unit must be initialised 
    ''' after the complete initialisation of the course in the FormationOffice scope.
    ''' </summary>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Call the InitComplete's tool component to make common tasks done in initComplete()
            Dim toResult As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' If the answer of the component is not looking for, we call again the Plugin
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return toResult
            End If

            ' Open the Query
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)

            ' Get fields of the table and define the informationnal field corresponding to field name in a listinfos.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' The query opens in datasheet view in edit mode, which is the state the PreTest
            ' checks expect to find.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' Call the helper of the tools InitComplete to make final tasks in initComplete().
            toResult = My.Component.InitComplete.FinalTasks()
            ' If the answer of the component is not looking for, we call again the Plugin
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return toResult
            End If

        Catch pException As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_initcomplete_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        End Try
        ' Call the trace help's component, ending of initcomplete()
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' This methods is the pretest of the Assigned Unit
    ''' It should be called many times a seconds/minut / during the course.
    ''' It is used to make some rules real time to the student
    ''' </summary>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Call the PreTest's tool component to make common tasks done in Pretest()
            Dim toResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If


            ' Get application's handle and set it to the foreground
            My.Component.ApplicationManager.Activate()

            ' Check the file is open
            toResult = My.Component.PreTest.IsDatabaseOpened((Paths("File_DestinationName_1")), Paths)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check the table exists
            toResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check the query exists
            toResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check whether the query is open 
            toResult = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check whether the query is activated 
            toResult = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check the query is not in edit mode 
            toResult = My.Component.PreTest.IsInEditMode(False)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If


            ' Check whether the table is in valid mode 
            toResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check whether the query is in valid mode
            toResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Check if that is a select query
            toResult = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' verify there is not source or you do it with one source only
            toResult = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            '' Verify the existence of the wanted fields in the query.
            toResult = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            toResult = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Verifiy the field of the table (no add or delete is tolerated)
            toResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

            ' Call the helper of the tools PreTest to make final tasks in PreTest().
            toResult = My.Component.PreTest.FinalTasks()
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return toResult
            End If

        Catch pException As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_pretest_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        End Try
        ' Call the trace help's component, ending of pretest()
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' This methods is the test of the Assigned Unit
    ''' It should be called when the course is asked to be evaluate.
    ''' it should return a valid rucuplante Id to the caller
    ''' </summary>
    ''' <param name="result">Test's own result</param>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The caller's result is replaced before anything else, so even when an exception is
        ' thrown the caller never keeps a result from an earlier call.
        result = New Interfaces.AssignedUnit.Result()
        ' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Get the informations of the query
            Dim toQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))

            ' Get field criteria of a query with SQL code
            Dim SQLstr As String = myQuery.formatSQLString(myQuery.getSQLCondition(toQuery), False, False)

            ' The criterion is always the first day of the configured month. A non-numeric year or
            ' month resource, or a month outside 1 to 12, throws here and is reported as a test
            ' error.
            Dim toDateCriteria As New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")), CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 1)
            ' Access SQL date literals are read month first, so the text is built as
            ' #month/day/year#. The numbers are concatenated without padding, so a month value of
            ' 3 produces "#3/1/" followed by the year, with no leading zero.
            Dim sDateCriteria As String = "#" & toDateCriteria.Month & "/" & toDateCriteria.Day & "/" & toDateCriteria.Year & "#"

            ' This is a plain substring search with no spaces between the field name, ">=" and the
            ' literal. It only matches if formatSQLString returns the condition in that compact
            ' form. A missing date criterion gives Html_Response_A before the criteria are even
            ' counted.
            If SQLstr.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sDateCriteria) = -1 Then

                ' If the query's field code doesn't contain user' field criteria, send the corresponding feedback.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Count the criteria 
            Dim cpt As Integer = myQuery.countCriterias(SQLstr)

            ' If criteria condition is empty, send the corresponding feedback.
            If cpt = 0 Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf cpt > 1 Then
                ' If the query's field code contains more than 1 criteria, send the corresponding feedback.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Get the table that contain the conditions in the query
            Dim tCriteria As List(Of String()) = myQuery.getCriteriasInCondition(SQLstr)

            ' if both criteria are on the field "Date"
            If tCriteria(0)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) And tCriteria(1)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) Then
                ' then send the corresponding feedback.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Html_Response_SRF is reused here, so an empty condition and a condition without the
            ' town field give the learner the same feedback.
            If Not tCriteria(0)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) And Not tCriteria(1)(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) Then
                ' If none of the criteria is on the field "Town", send the corresponding feedback.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If the link beetween the 2 criteria is "or" then send the corresponding feedback.
            If tCriteria(1)(0).ToLower = "or" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'if no pair of criteria holds both the expected town criteria and the expected date criteria, the query is not correct.
            If Not (tCriteria(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=" & Chr(34) & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & Chr(34)) And tCriteria(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sDateCriteria)) And Not (tCriteria(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=" & Chr(34) & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & Chr(34)) And tCriteria(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sDateCriteria)) And _
                    Not (tCriteria(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " like " & Chr(34) & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & Chr(34)) And tCriteria(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sDateCriteria)) And Not (tCriteria(1)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " like " & Chr(34) & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & Chr(34)) And tCriteria(0)(1).ToString.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sDateCriteria)) Then
                ' Then send the corresponding feedback
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score is set only on this path. Every feedback path above sets only Message and
            ' still returns Ok, because the ready state reports whether the check ran, not whether
            ' the answer was right.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch pException As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_test_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        End Try
        ' Call the trace help's component, ending of test()
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' This methods is the testcomplete of the Assigned Unit
    ''' It should be called after the end of the evaluation.
    ''' It should be used to close the file and to reverse the change
    ''' you have made on the system.
    ''' 
    ''' !!! STRONG ALERT !!!
    ''' the two methods pretest and testcomplete are the most important
    ''' to develop / You must do some tests to verify if it works in all 
    ''' the case I have given you / otherwise it generate some issues that
    ''' affect the student training Courses. and take time to student to 
    ''' re-install it.
    ''' 
    ''' Watch the document called testComplete to avoid usual issue in this
    ''' methods.
    ''' </summary>
    ''' <returns>operation's own status</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Call the trace help's component
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Call the TestComplete's tool component to make common tasks done in testcomplete()
            Dim toResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only a KO status closes the files in the working folder before returning. Any
                ' other non-Ok status returns with them left open.
                If toResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim toResultClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If toResultClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return toResultClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return toResult
            End If


            ' Reverse changes inside the worksession file
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Close database
            My.Component.TestComplete.CloseWorkingFile((Paths("File_DestinationName_1")), Paths)

            ' Close and open files (like the woksession data file) before the end of the course 
            toResult = My.Component.TestComplete.CloseOtherFiles()
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return toResult
            End If

            ' Reverse changes made in the registry
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Close all files in the working folder
            toResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If toResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return toResult
            End If

            ' Reverse changes like making file read-only 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch pException As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pException As Exception
            Dim pExWindowsApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pException)
            pExWindowsApp.ErrorNumber = enuExceptionNumber.AU1x8605_testcomplete_error
            Trace.TraceError("Error : " & pExWindowsApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'the error is throw back to the fwkFo
            Throw pExWindowsApp
        End Try
        ' Call the trace help's component, ending of testcomplete()
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' This methods is the enumeration for the error descriptions
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ' Errors numbers for each step of the Assigned Unit
        AU1x8605_preinit_error = 74685642
        ''' <summary>
        ''' Each stage has its own consecutive number, so an error number alone identifies the stage
        ''' that failed. The values must stay distinct.
        ''' </summary>
        AU1x8605_init_error = 74685643
        AU1x8605_initcomplete_error = 74685644
        AU1x8605_pretest_error = 74685645
        AU1x8605_test_error = 74685646
        AU1x8605_testcomplete_error = 74685647
    End Enum
End Class
