' Runs one graded exercise on an Access database through the plugin's stages. PreInit clears the
' working folder and saves the user's settings, and Init copies the exercise file into that folder
' and opens it. InitComplete records the client table's field names and opens the target query in
' design view, and PreTest checks the environment. Test parses the query's SQL to grade it, and
' TestComplete restores the settings and closes the files. The stages share state through instance
' fields, so they must run in that order: userParameters is filled in PreInit and read back in
' TestComplete, and initFieldTable is filled in InitComplete and checked in PreTest.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports System.Globalization

Friend Class AU1x8611
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Settings holder that lives for the whole lifecycle of this object. PreInit passes it to
  ''' SaveRegistryValues, SaveParamUser and FinalTasks, and TestComplete hands the same instance to
  ''' RestoreParamDatabase and RestoreParamUser.
  ''' </summary>
  Private userParameters As New UserParameters
  ''' <summary>
  ''' Helper that empties the working folder in PreInit and lists the client table's field names in
  ''' InitComplete.
  ''' </summary>
  Private common As New Tools.Common
  Private dialogbox As New DialogBox

  ''' <summary>
  ''' Field names of the client table, captured in InitComplete before the user edits anything;
  ''' PreTest checks the table against this list. Until InitComplete runs, it is an empty list, not
  ''' Nothing.
  ''' </summary>
  Private initFieldTable As New MyListOfString
  ''' <summary>
  ''' SQL helper used only by Test, to pull the grouping, fields, HAVING and WHERE parts out of the
  ''' query definition.
  ''' </summary>
  Private myQuery As New MyQuery

#Region " GUID "

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      'Registre \HKEY_CLASSES_ROOT\CLSID
      Return Nothing
    End Get
  End Property

#End Region

#Region " Paths "

  ''' <summary>
  ''' Shadows the base Paths with a typed view of the base field pioPaths. The getter casts on every
  ''' read, so if pioPaths holds another type, each stage that reads Paths fails with an
  ''' InvalidCastException, which that stage wraps as its own error.
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    Get
      Return CType(pioPaths, Component.Paths)
    End Get
    Set(ByVal value As Component.Paths)
      pioPaths = value
    End Set
  End Property

#End Region

#Region " Enum Etape "

  ''' <summary>
  ''' Error numbers attached to wrapped exceptions, one per stage. The values count up from
  ''' 74685678, so init_error is 74685679 and testcomplete_error is 74685683.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU1x8611_preinit_error = 74685678
    AU1x8611_init_error
    AU1x8611_initcomplete_error
    AU1x8611_pretest_error
    AU1x8611_test_error
    AU1x8611_testcomplete_error
  End Enum

#End Region

#Region " Etapes "

#Region " PreInit "
  ''' <summary>
  ''' Runs the resource and application checks first and returns their state unchanged if either is
  ''' not Ok. Only when both pass does it clear the working folder and save the user's settings; it
  ''' then hands the final state to the base class.
  ''' </summary>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Dim readyState As AssignedUnit.ReadyState
    Try

      ' Opérations préalables
      readyState = My.Component.PreInit.initAU(Resources)
      ' Any non-Ok value ends the stage, not only errors, and the trace is closed before
      ' returning; every stage below repeats this pattern.
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return readyState
      End If

      readyState = My.Component.PreInit.IsValidApplication
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return readyState
      End If

      ' Because the early returns come first, a failed check leaves the working folder and the
      ' saved settings untouched.
      Me.common.emptyTheFolder(Me.Paths.WorkingFolder)
      My.Component.PreInit.SaveRegistryValues(Me.userParameters)
      My.Component.PreInit.CommonTasks()
      My.Component.PreInit.SaveParamUser(Me.userParameters)
      My.Component.PreInit.FinalTasks(Me.userParameters)
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_preinit_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw e
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit()
  End Function
#End Region

#Region " Init "

  ''' <summary>
  ''' Copies the file named by File_SourceName_1 from the source folder into the working folder as
  ''' File_DestinationName_1, then opens that copy as Access's current database. The user works on
  ''' the copy, and the source file is not opened here.
  ''' </summary>
  Public Overrides Function Init() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim readyState As AssignedUnit.ReadyState
    Dim fileInfos As Client.Plugin.Base.Component.FileInfos
    Try

      readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return readyState
      End If

      Dim foldersInfos As New Client.Plugin.Base.Component.FolderInfos

      With foldersInfos
        .SourceFolder = Me.Paths.SourceFilePath
        .DestinationFolder = Me.Paths.WorkingFolder

        ' Both names come from the unit's resources. Paths.Item is later looked up with the same
        ' key, File_DestinationName_1, to find the full path of the copy.
        fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                            My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
        .FileInfosList.Add(fileInfos)
      End With
      Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)
      ' Opens the copy non-exclusively with an empty password. PreTest and TestComplete find the
      ' same file through the same Paths key.
      My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

      My.Component.Init.FinalTasks()
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_init_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw e
    Finally
      fileInfos = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
  End Function

#End Region

#Region " InitComplete "

  ''' <summary>
  ''' Sets up the user's starting view: it selects the target query, records the client table's
  ''' field names and opens the query in design view. A non-Ok state from either CommonTasks or
  ''' FinalTasks is returned as is.
  ''' </summary>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Dim readyState As AssignedUnit.ReadyState
    Try

      readyState = My.Component.InitComplete.CommonTasks()
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return readyState
      End If

      ' The True argument selects the query in the database window before it is opened below.
      My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)

      ' The snapshot is taken before the user starts editing, so PreTest can check the table's
      ' fields against the state the exercise began with.
      initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

      ' Design view with edit access is the state in which the user is handed the query.
      My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

      readyState = My.Component.InitComplete.FinalTasks()
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return readyState
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_initcomplete_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw e
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function

#End Region

#Region " PreTest "
  ''' <summary>
  ''' Checks, in order, that the environment is fit for grading and returns the first non-Ok state.
  ''' Later checks assume the earlier ones passed: the database must be open before objects are
  ''' looked up, and objects must exist before their mode, type, source and fields are read.
  ''' </summary>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Dim readyState As AssignedUnit.ReadyState
    Try

      readyState = My.Component.PreTest.CommonTasks()

      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      ' Brings Access to the front before checking which database and object are open and active.
      My.Component.ApplicationManager.Activate()

      '//// Open file : toujours le dernier
      readyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Exist Question
      readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '///// Open query
      readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '///// Activated query
      readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Fermer EDIT
      readyState = My.Component.PreTest.IsInEditMode(False)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Open object in good mode
      readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      ' Both the table and the query must be open in an accepted mode before the query's
      ' definition is examined.
      readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Check query's type
      readyState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Check query's source
      readyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      '//// Check Field
      readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Me.initFieldTable)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

      readyState = My.Component.PreTest.FinalTasks()
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return readyState
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_pretest_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw e
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest()
  End Function
#End Region

#Region " Test "


  ''' <summary>
  ''' Grades the saved SQL of the target query through a chain of checks. The first failed check
  ''' writes its resource message into result and still returns Ok, because a wrong answer is a
  ''' graded outcome and not a failure. Only when every check passes is Score set to 100. String
  ''' checks run on lowercased text, which is why each resource name is lowercased before
  ''' comparison.
  ''' </summary>
  Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.[Interfaces].AssignedUnit.Result) As AssignedUnit.ReadyState
    ' result is replaced on each call, so no earlier grading carries over. On every rejected path
    ' Score keeps the new object's default.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result
    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    Try
      ' The query definition is read from the current database by its resource name. If no query
      ' has that name, the DAO lookup throws and the error is wrapped as test_error.
      Dim query As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

      '                  0  1,5  3   3,5   5  5,5  7  7,5  9
      '                  (---!----------!------------!-----)
      ' CONDITION     1    S     S     **    -     -    -  S
      ' CONDITION     2    -     -     **    S     S    -  S
      ' CONDITION     3    -     -     **    -     S    S  S

      If myQuery.hasGroup(query) = False Then
        ' A query without grouping gets response A at once, and no other part of its SQL is
        ' inspected.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      Dim fields As List(Of String) = myQuery.getFields(query)
      ' The select list must have two or three fields; a query with four output columns, for
      ' example, gets response C here.
      If fields.Count <> 3 And fields.Count <> 2 Then
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie la colonne Groupe
      If fields.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name")) = False And fields.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name")) = False And myQuery.formatSQLString(query.SQL, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) = False Then
        ' Reached when the select list holds neither the department nor the client-code field and
        ' the date field name appears nowhere in the SQL. Any one of the three is enough to pass.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie la présence du count
      If myQuery.formatSQLString(query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False And myQuery.formatSQLString(query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False Or myQuery.formatSQLString(query.SQL, True, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & ") as") = True Then

        ' In VB, And binds tighter than Or. Response D is given when neither count pattern is
        ' present in the text formatted with False, False, or when the text formatted with True,
        ' False has the department field followed by ") as". The first pattern is "count" followed
        ' by the table, a dot, the client-code field and " as "; the second is "count" followed by
        ' the client-code field alone.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      End If

      ' Le groupe
      If myQuery.formatSQLString(query.SQL, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) = False Then
        ' The date field must appear somewhere in the SQL; if it does not, response SRF is given.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie la ligne group by
      If myQuery.getGroups(query).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) = False And myQuery.getGroups(query).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) = False Then
        ' The grouping must include the department field, either qualified with the client table
        ' or bare, compared as lowercased names.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie le having
      If myQuery.getHavings(query, False).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Or myQuery.getHavings(query, False).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower) Then
        ' Neither the department nor the client-code field may appear in what getHavings returns;
        ' a filter on either gives response E.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie s'il n'y a pas de between dans la condition
      If myQuery.hasOperatorInCondition(query.SQL) Then
        ' hasOperatorInCondition is given the raw SQL, not the formatted text; when it reports
        ' true, the answer gets response G.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Récupère la where condition
      Dim sqlCondition As String = myQuery.getSQLCondition(query)

      If myQuery.formatSQLString(sqlCondition, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) = False And myQuery.formatSQLString(sqlCondition, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) = False Then

        ' The WHERE condition must mention the date field, bare or qualified with the client
        ' table, or response F is given.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Strips the table qualifier and the word where. A condition such as where table.date>=X
      ' therefore becomes date>=X, with whatever spacing formatSQLString left.
      Dim stringDate As String = myQuery.formatSQLString(sqlCondition, False, False).ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")

      Dim dateParam As Date
      ' Removing the comparison signs and the date field name should leave only the date literal,
      ' which is parsed with the culture built from 1033. Leftover text, such as a second
      ' comparison joined by and, makes the parse fail and gives response G.
      If Date.TryParse(stringDate.Replace("=", "").Replace("<", "").Replace(">", "").Replace(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower, ""), New MyCultureInfo(1033), DateTimeStyles.None, dateParam) = False Then
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' The expected bound is day 5 of the year and month taken from the resources. A non-numeric
      ' resource makes CType throw, and an out-of-range month makes the Date constructor throw;
      ' both are wrapped as test_error.
      Dim dateMin = New Date(CType(My.Component.Resources.AuResources.GetStringValue("var_DateYear"), Integer), CType(My.Component.Resources.AuResources.GetStringValue("var_DateMonth"), Integer), 5)

      ' Day 4 is also accepted, but only with a strict > comparison, as checked below.
      Dim dateMinYesterday As Date = dateMin.AddDays(-1D)

      ' Two answers pass: the parsed date equals day 5 and date>= is present, or it equals day 4,
      ' date> is present and there is no = anywhere in the text. The = test is needed because
      ' searching for date> also matches date>=. For example, date>= with day 4 fails both
      ' branches and gets response G, and so does date> with day 5.
      If (( _
                 Date.Compare(dateMin, dateParam) = 0 And _
                 ((stringDate.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=")) <> -1)) Or _
             (Date.Compare(dateMinYesterday, dateParam) = 0 And _
                 ((stringDate.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">")) <> -1) And _
                 (stringDate.IndexOf("=") = -1))) = False Then
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when every check above has passed.
      result.Score = 100
      result.Message = My.Component.Resources.AuResources.HtmlWellDone
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_test_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw e
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

#End Region

#Region " TestComplete "

  ''' <summary>
  ''' Restores the user's settings and closes the files opened for the exercise. When CommonTasks
  ''' returns None, it still tries to close every file in the working folder. It returns that close
  ''' state if the close fails, and the None state otherwise, so the caller gets a non-Ok result
  ''' either way.
  ''' </summary>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Dim readyState As AssignedUnit.ReadyState
    Try

      readyState = My.Component.TestComplete.CommonTasks()
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
          If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return closeState
          End If
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return readyState
      End If

      ' Database parameters are restored while the working copy is still open. CloseWorkingFile
      ' then closes it through the same Paths key used in Init and PreTest.
      My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)
      My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

      readyState = My.Component.TestComplete.CloseOtherFiles()
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return readyState
      End If

      ' The user parameters saved in PreInit are restored only after the other files have closed
      ' successfully; an early return above skips this restore.
      My.Component.TestComplete.RestoreParamUser(Me.userParameters)

      ' The working folder is swept again before finalTasks, which receives the same folder.
      readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
      If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return readyState
      End If

      My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      e.ErrorNumber = enuExceptionNumber.AU1x8611_testcomplete_error
      System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw e
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete()
  End Function

#End Region

#End Region

End Class
