' Grades an Access exercise: a select query on a clients table must count client codes per
' department from a given date, filter on a department parameter, and be shown as a datasheet. The
' class overrides the assigned-unit lifecycle, which runs PreInit, Init, InitComplete, PreTest,
' Test and TestComplete in that order. PreInit saves settings into userParams, and Init copies and
' opens the exercise database. InitComplete records the clients table's fields in initFieldTable
' and opens the query in design view, and PreTest checks preconditions. Test inspects the query's
' SQL and the active datasheet, and TestComplete restores userParams and closes files. Object,
' field and expected-value names are read from AuResources strings rather than written as
' literals.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports System.Globalization
Imports AccessInterop = Microsoft.Office.Interop.Access

Imports Microsoft.Office.Interop.Access.Dao


''' <summary>
''' Each lifecycle override follows the same pattern. It returns the first non-Ok ReadyState from a
''' helper unchanged and rethrows a WindowsApplicationException as is. It wraps any other exception
''' in a WindowsApplicationException carrying this class's error number for that phase, then throws
''' it.
''' </summary>
Class AU1x6612
Inherits AssignedUnitModel
   
#Region "Déclaration des variables"
   ''' <summary>
   ''' PreInit fills this instance through SaveRegistryValues and SaveParamUser, and TestComplete
   ''' hands it to RestoreParamDatabase and RestoreParamUser. The same object must therefore live
   ''' through the whole lifecycle.
   ''' </summary>
   Private userParams As New UserParameters
   ''' <summary>
   ''' Used by PreInit to empty the working folder and by InitComplete to read the clients table's
   ''' field names.
   ''' </summary>
   Private commonTool As New Tools.Common
   Private dialogBoxTool As New DialogBox
   ''' <summary>
   ''' InitComplete replaces this with the clients table's field names, and PreTest passes it to
   ''' FieldTableOK. If InitComplete stops before that step, PreTest compares against the list
   ''' constructed here.
   ''' </summary>
   Private initFieldTable As New MyListOfString
   ''' <summary>
   ''' Test uses it to parse the query's SQL text, WHERE condition, GROUP BY entries and HAVING
   ''' clauses.
   ''' </summary>
   Private queryTool As New MyQuery
   
   ''' <summary>
   ''' There is one error number per lifecycle phase, so a logged wrapped exception shows which
   ''' override failed.
   ''' </summary>
   Private Enum enuExceptionNumber
        AU1x6612_PreInit_Error = 44507303
        AU1x6612_Init_Error = 44507304
        AU1x6612_InitComplete_Error = 44507305
        AU1x6612_PreTest_Error = 44507306
        AU1x6612_Test_Error = 44507307
        AU1x6612_TestComplete_Error = 44507308
    End Enum
   
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get

            'Activation de la methode pour chaque classe propre
        End Get

    End Property


#End Region
   
#Region "Override des méthodes"
   ''' <summary>
   ''' Get the paths
   ''' </summary>
   Protected Shadows Property Paths() As Component.Paths
      Get
         ' CType throws InvalidCastException if the stored object is not a Component.Paths, so
         ' every Me.Paths use below depends on the base class storing that type.
         Return CType(Me.pioPaths, Component.Paths)
      End Get

      Set(ByVal Value As Component.Paths)
			Me.pioPaths = Value
      End Set
    End Property
   
    ''' <summary>
    ''' Prepares the machine before the exercise starts. A failed resource or application check
    ''' returns before any folder or setting is touched.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim myReturn As ReadyState
            ' initAU receives this unit's Resources, and its non-Ok state is handed back to the
            ' caller as is.
            myReturn = My.Component.PreInit.initAU(Resources)

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return myReturn
            End If

            myReturn = My.Component.PreInit.IsValidApplication()

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return myReturn
            End If
            ' This runs before Init copies the exercise file into this same folder.
            commonTool.emptyTheFolder(Me.Paths.WorkingFolder)


            ' Both this call and SaveParamUser write into userParams, which TestComplete restores
            ' from later. They must therefore run before the student's session changes anything.
            Call My.Component.PreInit.SaveRegistryValues(userParams)

            Call My.Component.PreInit.CommonTasks()

            Call My.Component.PreInit.SaveParamUser(userParams)

            Call My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            ' An exception of this type already carries its own error number, so it is rethrown
            ' unchanged once the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged through
            ' Trace.TraceError. FinTrace is called here because the Throw skips the FinTrace after
            ' End Try.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_PreInit_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step succeeded, and the final state comes from the base class.
        Return MyBase.PreInit()

    End Function
   
   ''' <summary>
   ''' Copies the exercise database from the source folder into the working folder and opens that
   ''' copy as Access's current database.
   ''' </summary>
   Public Overrides Function Init() As AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
      Dim myReturn As ReadyState

      ' Both objects are set to Nothing in Finally, on success and on failure.
      Dim myFileInfos As FileInfos
      Dim myFolderInfos As FolderInfos
      
      Try
         

           myReturn = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return myReturn
            End If


            myFolderInfos = New FolderInfos

            ' The copy goes from the configured source folder to the working folder that PreInit
            ' emptied.
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' A single FileInfos pairs the source file name with the destination file name, both
            ' read from the resource strings File_SourceName_1 and File_DestinationName_1.
            myFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            myFolderInfos.FileInfosList.Add(myFileInfos)


            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            ' Paths.Item is looked up with the key File_DestinationName_1, the same key PreTest
            ' and TestComplete use to find this database. OpenCurrentDatabase gets False for
            ' exclusive access and an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
         
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString, "Init")
         Throw
      Catch ex As Exception
         Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
         myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_Init_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
         Throw myWindowsApplicationException
        Finally
            myFileInfos = Nothing
            myFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function


   ''' <summary>
   ''' Prepares the query for the student. It records the table's current fields, then leaves the
   ''' query open in design view.
   ''' </summary>
   Public Overrides Function InitComplete() As AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
      Dim myReturn As ReadyState

      Try

            myReturn = My.Component.InitComplete.CommonTasks

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return myReturn
            End If

            ' The True argument selects the query in the navigation pane before it is opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)
         
         ' The field list is captured here, before the student edits anything, so PreTest's
         ' FieldTableOK can compare the table against this snapshot.
         initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
         
         ' Design view with edit mode is the starting state. Test later requires the query to be
         ' in datasheet view, so the student has to run it.
         My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
         
            myReturn = My.Component.InitComplete.FinalTasks()

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return myReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches the one in Init, so the error number is what tells an
            ' InitComplete failure apart from an Init failure.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_InitComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


   ''' <summary>
   ''' Runs a chain of preconditions before grading. The first non-Ok state is returned as is and
   ''' later checks are skipped, so the order below decides which problem gets reported.
   ''' </summary>
   Public Overrides Function PreTest() As AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
      Dim myReturn As ReadyState
            
      Try
         
         myReturn = My.Component.PreTest.CommonTasks()
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
         
         ' Access is brought to the front before the checks that look at which objects are open
         ' and active.
         My.Component.ApplicationManager.Activate()
         
         ' The opened database must be the working copy found under the File_DestinationName_1
         ' key.
         myReturn = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
         
         ' Both the clients table and the query must exist before their mode, type, source and
         ' fields are examined.
         myReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
         
         myReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If

         ' Test reads the query's CurrentView and Screen.ActiveDatasheet, so the query must be
         ' open and active when grading starts.
         myReturn = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If

         myReturn = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
         
         myReturn = My.Component.PreTest.IsInEditMode(False)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
                 
         myReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
         
         myReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If

            ' dbQSelect is DAO's select query type, so a query converted to another kind is caught
            ' here.
            myReturn = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), QueryDefTypeEnum.dbQSelect)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return myReturn
            End If

         ' The query's source must be the clients table.
         myReturn = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
                  
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
                  
         ' The query must expose a field named by var_fieldCount_Name. Test expects a datasheet
         ' text box with this same name.
         myReturn = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name"))
            
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If
   
         ' This compares the table against the field names captured in InitComplete.
         myReturn = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return myReturn
         End If

            myReturn = My.Component.PreTest.FinalTasks()
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return myReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_PreTest_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw myWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
   End Function
   
   
   ''' <summary>
   ''' Grades the query through a fixed order of checks. The first failing check writes a response
   ''' message and returns Ok, so a wrong answer shows up in testResult, not in the ReadyState.
   ''' Score is set to 100 only when every check passes.
   ''' </summary>
   Public Overrides Function Test(ByRef testResult As Result) As AssignedUnit.ReadyState

      Dim sValue0 As String = String.Empty
      Dim sValue1 As String = String.Empty
      Dim sTextSQLDept As String = String.Empty
      Dim sCondition As String

      Dim dateRef As DateTime
      Dim dateBefore As DateTime
      Dim dateTest As DateTime
      Dim query As QueryDef
      Dim datasheet As AccessInterop.Form
            
      ' The caller's ByRef variable receives a new Result before any check runs.
      testResult = New Result

      TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
      
      Try
         
         ' DAO raises an error when no query has this name, and that error ends up in the generic
         ' catch below.
         query = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

         'Verifier que le champ client a un countcli as
         If Not queryTool.formatSQLString(query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") And Not queryTool.formatSQLString(query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") Then
            ' Reached when the formatted, lower-cased SQL contains neither "count" directly
            ' followed by "table.codefield as " nor "count" directly followed by "codefield as ".
            ' Nothing may stand between count and the name, so the match depends on the spacing
            ' formatSQLString leaves.
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If
         
         'Vérification de la date
         sTextSQLDept = queryTool.getSQLCondition(query)

         ' The WHERE condition must mention the date field, either bare or prefixed by the clients
         ' table name.
         If Not queryTool.formatSQLString(sTextSQLDept, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) And Not queryTool.formatSQLString(sTextSQLDept, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' Removing the lower-cased table prefix and the word where leaves something like
         ' "date>=x", where date is the field name and x the literal.
         sCondition = queryTool.formatSQLString(sTextSQLDept, False, False).ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")

         ' Stripping =, < and > and the field name leaves only the literal, so "date>=x" becomes
         ' "x" before parsing. Any text that TryParse cannot read as one date gives response A.
         If DateTime.TryParse(sCondition.Replace("=", "").Replace("<", "").Replace(">", "").Replace(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower, ""), New MyCultureInfo(1033), DateTimeStyles.None, dateTest) = False Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' The reference is day 5 of the year and month read from var_DateYear and var_DateMonth.
         ' CInt throws on non-numeric text, and the DateTime constructor throws on an out-of-range
         ' month; both cases reach the generic catch.
         dateRef = New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")), CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 5)
         dateBefore = dateRef.AddDays(-1)

         ' VB's And binds tighter than Or. Two forms pass: day 5 with "date>=", or day 4 with
         ' "date>" and no "=" anywhere in the condition. The "=" test is needed because "date>"
         ' also matches inside "date>=". For example, "date>=" with day 4 fails both branches, and
         ' so does "date>" with day 5.
         If Not (DateTime.Compare(dateRef, dateTest) = 0 And sCondition.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=") <> -1 Or DateTime.Compare(dateBefore, dateTest) = 0 And sCondition.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1 And sCondition.IndexOf("=") = -1) Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         'Vérification du regroupement
         If queryTool.getGroups(query).Count <> 1 Then
            ' Exactly one GROUP BY entry is required, so no grouping and an extra grouped column
            ' both give response A.
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' Group entries are compared with the lower-cased department field name, either bare or
         ' prefixed by the clients table name.
         If Not queryTool.getGroups(query).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) And Not queryTool.getGroups(query).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         'Vérification du paramètre
         If Not queryTool.hasHaving(query) Then
            ' A missing HAVING clause gives response C, while the earlier SQL structure checks
            ' give A.
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' The HAVING text must contain the department field followed directly by "=[", which is a
         ' bracketed name that Access treats as a parameter prompt when it matches no field. No
         ' spaces are allowed around "=".
         If Not queryTool.getHavings(query, True).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") And Not queryTool.getHavings(query, True).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         'Vérification de l'affichage en mode feuille de données
         If My.Component.ApplicationManager.Application.CurrentData.AllQueries(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name")).CurrentView <> AccessInterop.AcCurrentView.acCurViewDatasheet Then
            ' If the query is still in design view, where InitComplete left it, or in any other
            ' view than datasheet, the answer is response B.
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' PreTest already required the query to be open and active, so this is expected to be the
         ' query's datasheet.
         datasheet = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet

         ' Only one or two controls are accepted. With one, only the count column is shown. With
         ' two, the count column appears alongside either the department column or a subform.
         If datasheet.Controls.Count = 0 Or datasheet.Controls.Count > 2 Then
            testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' A single control must be a text box named after the count field. Its value on the
         ' current row must equal var_countDept, compared in lower case.
         If datasheet.Controls.Count = 1 Then
            If Not TypeOf datasheet.Controls(0) Is AccessInterop.TextBox OrElse CType(datasheet.Controls(0), AccessInterop.TextBox).Name.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
               testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
               TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If CType(datasheet.Controls(0), AccessInterop.TextBox).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_countDept").ToLower Then
               testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
               TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
         End If

         If datasheet.Controls.Count = 2 Then
            ' And binds tighter than Or, so this rejects the datasheet when either control is
            ' neither a TextBox nor a SubForm.
            If Not TypeOf datasheet.Controls(0) Is AccessInterop.TextBox And Not TypeOf datasheet.Controls(0) Is AccessInterop.SubForm Or Not TypeOf datasheet.Controls(1) Is AccessInterop.TextBox And Not TypeOf datasheet.Controls(1) Is AccessInterop.SubForm Then
               testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
               TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Two subforms leave no count column, so this case fails.
            If TypeOf datasheet.Controls(0) Is AccessInterop.SubForm And TypeOf datasheet.Controls(1) Is AccessInterop.SubForm Then
               testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
               TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If TypeOf datasheet.Controls(0) Is AccessInterop.TextBox And TypeOf datasheet.Controls(1) Is AccessInterop.TextBox Then
               ' Both names are required, in either order: the count field and the department
               ' field.
               If Not (CType(datasheet.Controls(0), AccessInterop.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower And CType(datasheet.Controls(1), AccessInterop.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower Or CType(datasheet.Controls(0), AccessInterop.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower And CType(datasheet.Controls(1), AccessInterop.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower) Then
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If

               ' An exception while reading either value gives response C instead of reaching the
               ' outer catch.
               Try
                  sValue0 = CType(datasheet.Controls(0), AccessInterop.TextBox).Value.ToString.ToLower
                  sValue1 = CType(datasheet.Controls(1), AccessInterop.TextBox).Value.ToString.ToLower
               Catch exValue As Exception
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End Try

               ' The names were checked above, so when control 0 is not the count field it is the
               ' department field. In that case the expected count and department values swap
               ' sides.
               If CType(datasheet.Controls(0), AccessInterop.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
                  If sValue0 <> My.Component.Resources.AuResources.GetStringValue("var_countDept") Or sValue1 <> My.Component.Resources.AuResources.GetStringValue("var_deptName").ToLower Then
                     testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                     TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                     Return New ReadyState(ReadyState.EnuReadyState.Ok)
                  End If
               Else
                  If sValue1 <> My.Component.Resources.AuResources.GetStringValue("var_countDept") Or sValue0 <> My.Component.Resources.AuResources.GetStringValue("var_deptName").ToLower Then
                     testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                     TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                     Return New ReadyState(ReadyState.EnuReadyState.Ok)
                  End If
               End If
            End If

            ' When a subform sits beside the text box, only the text box's name and value are
            ' checked; the subform itself is not examined.
            If TypeOf datasheet.Controls(0) Is AccessInterop.TextBox And TypeOf datasheet.Controls(1) Is AccessInterop.SubForm Then
               If CType(datasheet.Controls(0), AccessInterop.TextBox).Name.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If

               If CType(datasheet.Controls(0), AccessInterop.TextBox).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_countDept").ToLower Then
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If
            End If

            ' This is the mirror of the case above, with the subform first and the count text box
            ' second.
            If TypeOf datasheet.Controls(1) Is AccessInterop.TextBox And TypeOf datasheet.Controls(0) Is AccessInterop.SubForm Then
               If CType(datasheet.Controls(1), AccessInterop.TextBox).Name.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If

               If CType(datasheet.Controls(1), AccessInterop.TextBox).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_countDept").ToLower Then
                  testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                  TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                  Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If
            End If
         End If

         ' Reached only after every check above has passed.
         testResult.Score = 100
         testResult.Message = My.Component.Resources.AuResources.HtmlWellDone

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString, "Test")
         Throw
      Catch ex As Exception
         Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
         myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_Test_Error
         Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
         TraceHelp.FinTrace(Me.GetType().ToString, "Test")
         Throw myWindowsApplicationException
      End Try

      TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
      'le code est bon
      Return New ReadyState(ReadyState.EnuReadyState.Ok)

   End Function
   
   ''' <summary>
   ''' Restores settings and closes files in a fixed order. Database parameters are restored before
   ''' the working file closes. Other files close before user parameters are restored. The working
   ''' folder's files are closed last, before the final tasks.
   ''' </summary>
   Public Overrides Function TestComplete() As AssignedUnit.ReadyState
      'Close the working file
      TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
      Dim myReturn As ReadyState
      
      Try
         
         
         'Common part
         myReturn = My.Component.TestComplete.CommonTasks()
         ' A None state from CommonTasks still triggers the working-folder close, and that close's
         ' own failure is returned first. Any other non-Ok state is returned without cleanup.
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            If myReturn.ReadyState = ReadyState.EnuReadyState.None Then
               Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
               If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                  Return closeResult
               End If
            End If
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Return myReturn
         End If
         
         ' This consumes the values PreInit saved through SaveRegistryValues into userParams.
         My.Component.TestComplete.RestoreParamDatabase(userParams)
         
         My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
         
         myReturn = My.Component.TestComplete.CloseOtherFiles()
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Return myReturn
         End If
         
         My.Component.TestComplete.RestoreParamUser(userParams)
         
         ' This second call on the working folder is the normal-path counterpart of the None-state
         ' cleanup above.
         myReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
         If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Return myReturn
         End If
         
         ' The final tasks receive the working folder only after its files have been closed.
         My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
         
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
         myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x6612_TestComplete_Error
         Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
         TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
         Throw myWindowsApplicationException
      End Try

      TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
      ' Reached only when every close and restore step succeeded, and the final state comes from
      ' the base class.
      Return MyBase.TestComplete()
   End Function
#End Region
   
End Class
