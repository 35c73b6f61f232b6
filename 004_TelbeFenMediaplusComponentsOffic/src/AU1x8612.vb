' Grades one exercise on an Access database by preparing a working copy of a source file, opening
' it, and then checking the SQL and the datasheet of one query against values read from resources.
' The host drives it through PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each
' phase runs My.Component helper tasks in a fixed order and returns the first ReadyState that is
' not Ok without running the later steps. State crosses phases through fields: userParameters is
' saved in PreInit and restored in TestComplete, and the table field names captured in
' InitComplete are compared in PreTest. In every phase, an unexpected exception is wrapped in a
' WindowsApplicationException carrying a phase-specific error number, while a
' WindowsApplicationException is rethrown unchanged.
Option Strict On
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Inherits AssignedUnitModel, whose phase methods supply the Ok result that PreInit, Init,
''' InitComplete, PreTest and TestComplete return once all their own steps succeed.
''' </summary>
Friend Class AU1x8612
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Holds the saved registry values and user parameters. PreInit passes this same instance to
    ''' its save helpers, and TestComplete passes it to RestoreParamDatabase and RestoreParamUser,
    ''' so it must not be replaced between those phases.
    ''' </summary>
    Private userParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared helper used here to empty the working folder in PreInit and to read the client
    ''' table's field names in InitComplete.
    ''' </summary>
    Private common As New AssignedUnits.Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Field names of the client table captured in InitComplete before the learner can edit
    ''' anything; PreTest's FieldTableOK compares the table against this list, and until
    ''' InitComplete runs it is the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' SQL helper used only by Test to normalise query text and to pull out its WHERE condition,
    ''' GROUP BY fields and HAVING clause.
    ''' </summary>
    Private myQuery As New MyQuery

#End Region

#Region "Enums"

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception's ErrorNumber. The values are
    ''' consecutive, so a logged number identifies both this class and the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x8612_preinit_error = 74685684
        AU1x8612_init_error = 74685685
        AU1x8612_initcomplete_error = 74685686
        AU1x8612_pretest_error = 74685687
        AU1x8612_test_error = 74685688
        AU1x8612_testcomplete_error = 74685689

    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths. CType throws InvalidCastException if pioPaths holds
    ''' an incompatible object, and Nothing passes through as Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Prepares the machine before any file is copied: resources, application check, a clean
    ''' working folder, then saved settings. A non-Ok state from the first two checks is returned
    ''' before the folder or any setting is touched.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim tstReadyState As AssignedUnit.ReadyState

            ' Resource initialisation comes first; if it is not Ok, nothing else in PreInit runs.
            tstReadyState = My.Component.PreInit.initAU(Resources)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreInit.IsValidApplication()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tstReadyState
            End If

            ' Emptying the working folder here means Init later copies the exercise file into an
            ' empty folder rather than next to files left from an earlier run.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values and user parameters are saved before CommonTasks and FinalTasks run,
            ' into the userParameters instance that TestComplete uses to put them back.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' An already-wrapped exception is rethrown with Throw so its stack and error number
            ' stay intact; only the trace end is written.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the pre-initialisation error number, logged
            ' through Trace.TraceError, and then thrown. The caller therefore always sees a
            ' WindowsApplicationException.
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_preinit_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder under the
    ''' destination name, then opens that copy in Access. The learner works on the copy, and PreTest
    ''' and TestComplete locate it again through Paths.Item with the same resource key.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can release it on both the success and the
        ' failure path.
        Dim fi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            Dim tstReadyState As AssignedUnit.ReadyState

            tstReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tstReadyState
            End If

            Dim fis As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' The destination is the folder that PreInit emptied, so the copied file is the only
            ' exercise file in it.
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names both come from resource keys.
            ' "File_DestinationName_1" is also the key passed to Paths.Item when the copy is
            ' opened, checked and closed later.
            fi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)

            Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            ' Opens the copied database, not the source, so whatever the learner changes never
            ' touches the original file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_init_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw myex
        Finally
            fi = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Puts the exercise in its starting state. It selects the query, records the client table's
    ''' field names, and opens the query in design view for editing. FinalTasks can still stop the
    ''' phase with a non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim tstReadyState As AssignedUnit.ReadyState

            tstReadyState = My.Component.InitComplete.CommonTasks()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tstReadyState
            End If

            ' Selects the query with InDatabaseWindow set to True, so it is highlighted in the
            ' navigation pane before being opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)

            ' Au début, on sauvegarde l'état de la base (en écriture par exemple)
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AssignedUnits.Tools.Common.paramField.name, True)

            ' The field snapshot on the line above is taken before the query opens in design view,
            ' so it reflects the table as copied and not any later edits.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            tstReadyState = My.Component.InitComplete.FinalTasks()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tstReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_initcomplete_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs an ordered chain of checks before grading: the working copy is still the open database,
    ''' the client table and the query exist, and the query is open and active. It then checks the
    ''' view modes, the query type, the source table, the count field, and the table fields against
    ''' the InitComplete snapshot. The first non-Ok state is returned and the later checks are
    ''' skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim tstReadyState As AssignedUnit.ReadyState

            tstReadyState = My.Component.PreTest.CommonTasks()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' The application manager is activated before the checks that look at which object is
            ' open and active.
            My.Component.ApplicationManager.Activate()

            'On vérifie que la base n'a pas bougée pendant qu'on à fait autre chose.
            tstReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths) 'En cours sur ce fichier
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' The query must be open and also the active object. Test relies on this when it reads
            ' Screen.ActiveDatasheet and treats that datasheet as the query's.
            tstReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.IsInEditMode(False)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' The view mode is checked separately for the table and for the query, each with its
            ' own object type.
            tstReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' La requête utilisée est une requete de type Selection
            tstReadyState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), DAO.QueryDefTypeEnum.dbQSelect)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' Checks that the query draws on the client table named in resources, the same table
            ' whose fields were captured in InitComplete.
            tstReadyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' On teste si la requête contient le champ Nb
            tstReadyState = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name"))
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            ' Compares the client table with the field names captured in InitComplete, so this
            ' check only means something if InitComplete ran first on this instance.
            tstReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If

            tstReadyState = My.Component.PreTest.FinalTasks()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tstReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_pretest_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw myex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the query in a fixed order: SELECT count, WHERE date condition, GROUP BY, HAVING,
    ''' datasheet view, then datasheet controls. A failed check is not an error: it sets a message
    ''' key and returns an Ok state, leaving Score as the fresh Result has it. Failures up to the
    ''' GROUP BY checks report "Html_Response_A", the view check reports "Html_Response_B", and the
    ''' HAVING and datasheet checks report "Html_Response_SRF". Score becomes 100 only when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Declared before the Try with empty values so they exist for the inner Try that reads the
        ' datasheet controls.
        Dim countFieldValue As String = String.Empty
        Dim deptFieldValue As String = String.Empty
        Dim sumCondition As String = String.Empty
        ' A new Result replaces whatever the caller passed by reference, so no earlier message or
        ' score carries over.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            Dim myQueryDef As DAO.QueryDef
            Dim val_SQL As String
            Dim dateControl As DateTime

            ' Reads the query definition from the database that is currently open, which PreTest
            ' has just checked is the working copy.
            myQueryDef = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

            ' The SELECT list must contain the count of the client code field, with or without the
            ' table prefix, followed by "as". For table T and field C, the normalised lowercase
            ' SQL must contain "countt.c as" or "countc as". There are no parentheses in the
            ' searched text, so the match depends on the form formatSQLString produces.
            If Not myQuery.formatSQLString(myQueryDef.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") _
                And Not myQuery.formatSQLString(myQueryDef.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The extracted WHERE condition feeds the date checks below.
            sumCondition = myQuery.getSQLCondition(myQueryDef)

            ' Champ Date nécessaire
            If Not myQuery.formatSQLString(sumCondition, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) _
                And Not myQuery.formatSQLString(sumCondition, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) Then
                ' The condition must mention the date field, with or without the table prefix;
                ' otherwise the answer gets "Html_Response_A".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Normalises the condition, lowercases it, and removes the table prefix and the word
            ' "where". For a table t and date field d, "where t.d>=x" becomes "d>=x".
            Dim pbCondition As String = myQuery.formatSQLString(sumCondition, False, False).ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")

            ' Strips the comparison signs and the date field name so that only the literal is
            ' left, then parses it with culture 1033. For example, "d>=x" leaves "x". Extra text
            ' such as a second clause normally makes parsing fail, and the answer gets
            ' "Html_Response_A".
            If Not DateTime.TryParse(pbCondition.Replace("=", "").Replace("<", "").Replace(">", "").Replace(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower, ""), New MyCultureInfo(1033), System.Globalization.DateTimeStyles.None, dateControl) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The expected bound is the 5th of the year and month configured in resources, and the
            ' alternative is the day before. CInt throws on a non-numeric resource, and that
            ' exception is reported as a test error.
            Dim currentDate As New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")), CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")), 5)
            Dim previouDay As DateTime = currentDate.AddDays(-1)

            ' VB gives And higher precedence than Or, so the condition reads (5th And "d>=") Or
            ' (4th And "d>" And no "=" anywhere). So "d>=" with the 5th passes, and "d>" with the
            ' 4th passes, but "d>=" with the 4th fails because it contains "=". Any other pairing
            ' gets "Html_Response_A".
            If Not ((DateTime.Compare(currentDate, dateControl) = 0 And pbCondition.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=") <> -1) Or (DateTime.Compare(previouDay, dateControl) = 0 And pbCondition.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1) And pbCondition.IndexOf("=") = -1) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'La partie GROUP BY doit contenir qu'un seul champ
            If Not (myQuery.getGroups(myQueryDef).Count = 1) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' la partie GROUP BY contient le champ département
            If Not myQuery.getGroups(myQueryDef).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) And Not myQuery.getGroups(myQueryDef).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Then
                ' The single GROUP BY field must be the department field; both the prefixed and
                ' the unprefixed spellings are accepted.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' From this point on, failures report "Html_Response_SRF" instead of
            ' "Html_Response_A".
            If Not myQuery.hasHaving(myQueryDef) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The HAVING clause must compare the department field, with or without the table
            ' prefix, with an expression that starts with a bracket.
            If Not myQuery.getHavings(myQueryDef, True).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") And Not myQuery.getHavings(myQueryDef, True).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que la requête s'ouvre en mode feuille de données
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name")).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet Then
                ' The query must currently be shown as a datasheet; any other view, including the
                ' design view opened in InitComplete, gets "Html_Response_B".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This is the active datasheet, which PreTest required to be the query.
            Dim formDataSheet As Microsoft.Office.Interop.Access.Form = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet

            Dim tempControls As New List(Of Microsoft.Office.Interop.Access.Control)

            ' Subforms are left out, so only the datasheet's own field controls are counted.
            For Each cnt As Microsoft.Office.Interop.Access.Control In CType(formDataSheet, Microsoft.Office.Interop.Access._Form3).Controls
                If TypeOf cnt IsNot Microsoft.Office.Interop.Access.SubForm Then
                    tempControls.Add(cnt)
                End If
            Next
            ' Only one or two controls are valid: one count column alone, or the count and
            ' department columns together.
            If tempControls.Count = 0 Or tempControls.Count > 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If tempControls.Count = 1 Then
                ' OrElse keeps the cast from running when the control is not a TextBox, which
                ' would otherwise throw.
                If Not TypeOf tempControls.Item(0) Is Microsoft.Office.Interop.Access.TextBox OrElse CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Name.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' The single count column must show the expected count from resources; the
                ' comparison ignores case.
                If CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_countDept").ToLower Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            If tempControls.Count = 2 Then
                If Not TypeOf tempControls.Item(0) Is Microsoft.Office.Interop.Access.TextBox Or Not TypeOf tempControls.Item(1) Is Microsoft.Office.Interop.Access.TextBox Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' The two text boxes must be the count and department fields in either order;
                    ' any other pair gets "Html_Response_SRF".
                    If Not (((CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower) And (CType(tempControls.Item(1), Microsoft.Office.Interop.Access._Textbox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower)) Or _
                            ((CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) And (CType(tempControls.Item(1), Microsoft.Office.Interop.Access._Textbox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower))) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    Else
                        ' The values are read in their own Try, so a control whose value cannot be
                        ' read is graded as "Html_Response_SRF" instead of being raised as a test
                        ' error.
                        Try
                            ' The values are stored by position, not by name: countFieldValue
                            ' always holds control 0. When control 0 is the department field, the
                            ' two variables hold each other's values, and the Else branch below
                            ' swaps the comparisons to match.
                            countFieldValue = CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Value.ToString.ToLower
                            deptFieldValue = CType(tempControls.Item(1), Microsoft.Office.Interop.Access._Textbox).Value.ToString.ToLower
                        Catch ex As Exception
                            result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                            Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End Try

                        If CType(tempControls.Item(0), Microsoft.Office.Interop.Access._Textbox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldCount_Name").ToLower Then
                            ' Control 0 is the count field here, so the count must equal
                            ' "var_countDept" and the department value must equal the lowercased
                            ' "var_deptName".
                            If (countFieldValue <> My.Component.Resources.AuResources.GetStringValue("var_countDept") Or deptFieldValue <> My.Component.Resources.AuResources.GetStringValue("var_deptName").ToLower) Then
                                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                            End If
                        Else
                            ' Here control 0 is the department field, so deptFieldValue holds the
                            ' count and countFieldValue holds the department name.
                            If deptFieldValue <> My.Component.Resources.AuResources.GetStringValue("var_countDept") Or countFieldValue <> My.Component.Resources.AuResources.GetStringValue("var_deptName").ToLower() Then
                                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                            End If
                        End If
                    End If
                End If
            End If

            ' Reached only when no check above has returned, so a full score means every check
            ' passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_test_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the machine after grading. It puts the database parameters back and closes the
    ''' working copy and the other files, then restores the user parameters, closes everything in
    ''' the working folder and runs the final tasks. Each step that returns a state can stop the
    ''' sequence early.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim tstReadyState As AssignedUnit.ReadyState

            tstReadyState = My.Component.TestComplete.CommonTasks()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder. If that close fails, its state is returned instead of None; any other
                ' non-Ok state is returned directly.
                If tstReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim tempReadystate As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If tempReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tempReadystate
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tstReadyState
            End If

            ' Database parameters are restored from userParameters before the working copy is
            ' closed; user parameters are restored only after the other files have closed
            ' successfully.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            tstReadyState = My.Component.TestComplete.CloseOtherFiles()
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tstReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closes anything still open in the working folder before finalTasks runs on that same
            ' folder.
            tstReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If tstReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tstReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = CType(enuExceptionNumber.AU1x8612_testcomplete_error, Integer)
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
