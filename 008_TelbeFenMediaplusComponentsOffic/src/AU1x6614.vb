' Runs one graded exercise against a copy of an Access database, through the phased lifecycle
' inherited from AssignedUnitModel. The preparation phases do four things: empty the working
' folder, save user and registry settings, copy the exercise file in and open it, and record the
' clients table's field names. PreTest uses those names to confirm the table is still as
' delivered. Test passes every saved query through four filters and scores 100 only when one
' query's condition matches the expected grouped COUNT(*)>1 subquery; each earlier dead end sets
' its own message. TestComplete restores the saved settings and closes the files, and every phase
' pairs DebutTrace with FinTrace on each exit.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component


Friend Class AU1x6614
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Shared between phases: PreInit passes this instance to the save calls, and TestComplete
    ''' passes the same instance to the restore calls.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Used by PreInit to empty the working folder and by InitComplete to read the clients table's
    ''' field names.
    ''' </summary>
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox()
    ''' <summary>
    ''' Filled in InitComplete and compared against the live table in PreTest, so InitComplete must
    ''' run before PreTest.
    ''' </summary>
    Dim initFieldClientsTable As New MyListOfString
    Dim initFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Parses the SQL of each saved query during Test (HAVING text, GROUP BY presence, condition
    ''' text).
    ''' </summary>
    Dim myQuery As New MyQuery


#Region " Property(ies) "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths; CType throws InvalidCastException if pioPaths holds an
    ''' object of another type.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Enumeration(s) "

    ''' <summary>
    ''' One error number per lifecycle phase, set on the WindowsApplicationException raised when a
    ''' non-application exception is wrapped in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6614_PreInit_Error = &H2A720B3
        AU1x6614_Init_Error = &H2A720B4
        AU1x6614_InitComplete_Error = &H2A720B5
        AU1x6614_PreTest_Error = &H2A720B6
        AU1x6614_Test_Error = &H2A720B7
        AU1x6614_TestComplete_Error = &H2A720B8
    End Enum

#End Region

#Region " Overridden Method(s) "

    ''' <summary>
    ''' Prepares the environment before the exercise file exists; any non-Ok state from the first
    ''' two checks is returned at once, and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim res As Base.AssignedUnit.ReadyState

            res = My.Component.PreInit.initAU(Me.Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            res = My.Component.PreInit.IsValidApplication()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            ' The working folder is emptied before anything is copied into it, so a file left by
            ' an earlier run cannot be opened in its place by Init.
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's error number and logged before being
            ' rethrown; the other phases follow the same pattern.
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_PreInit_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder and opens the copy in Access; the copy must
    ''' finish before OpenCurrentDatabase, which reads the destination path.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim fic As Base.Component.FileInfos
        Dim dos As Base.Component.FolderInfos
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
            Dim res As Base.AssignedUnit.ReadyState
            res = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If

            dos = New Base.Component.FolderInfos
            dos.SourceFolder = Paths.SourceFilePath
            dos.DestinationFolder = Paths.WorkingFolder
            ' The source and destination names come from resources, so the copy can be renamed on
            ' the way into the working folder.
            fic = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            dos.FileInfosList.Add(fic)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(dos)

            ' Opens the copy by its destination path, not the original, so the learner's work
            ' never touches the source file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_Init_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' Runs on success and failure alike, dropping the temporary copy descriptors.
            fic = Nothing
            dos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Runs after the database is open: it selects the exercise query in Access and snapshots the
    ''' clients table's field names for PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim res As Base.AssignedUnit.ReadyState
            res = My.Component.InitComplete.CommonTasks()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

            '   query
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_QuerySelect"), True)
            ' The stored list replaces the empty one created with the field, and it is the
            ' baseline FieldTableOK checks against later.
            initFieldClientsTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            res = My.Component.InitComplete.FinalTasks()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first state that is not Ok, so
    ''' later checks can assume the earlier ones passed (for example, the table checks assume the
    ''' database is open).
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
            Dim res As Base.AssignedUnit.ReadyState
            res = My.Component.PreTest.CommonTasks()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ' Brings Access to the front before the database and object checks run against it.
            My.Component.ApplicationManager.Activate()

            res = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            res = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            res = My.Component.PreTest.IsInEditMode(False)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            res = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' Fails if the clients table's fields differ from the snapshot taken in InitComplete.
            res = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldClientsTable)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            res = My.Component.PreTest.FinalTasks()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_PreTest_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the saved queries in four narrowing stages; each stage that leaves no candidate
    ''' returns Ok with a feedback message and leaves Score unset, so only a query that passes every
    ''' stage earns 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim listHaving As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim listGroup As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim listCondition As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            For Each qu As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                ' Stage one keeps queries whose lowercased HAVING text contains both "count" and
                ' ">1"; And does not short-circuit, so getHavings is evaluated twice for every
                ' query.
                If (myQuery.getHavings(qu, False).ToLower.Contains("count") And myQuery.getHavings(qu, False).ToLower.Contains(">1")) Then
                    listHaving.Add(qu)
                End If
            Next

            ' No query counts groups at all, giving the first feedback message.
            If (listHaving.Count = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            For Each qu As Microsoft.Office.Interop.Access.Dao.QueryDef In listHaving
                ' AndAlso binds looser than And, so getHavings runs only when the query has
                ' both a GROUP BY and a HAVING.
                If (myQuery.hasGroup(qu) And myQuery.hasHaving(qu) AndAlso myQuery.getHavings(qu, False).ToLower.Contains("count*>1")) Then
                    listGroup.Add(qu)
                End If
            Next

            ' Stage two requires a GROUP BY, a HAVING and the exact compact text "count*>1". For
            ' example, a HAVING rendered as "count*>=1" passed stage one only if it also contained
            ' ">1", and it fails here.
            If (listGroup.Count = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim sqlcdtion As String
            For Each qu As Microsoft.Office.Interop.Access.Dao.QueryDef In listGroup
                sqlcdtion = myQuery.formatSQLString(myQuery.getSQLCondition(qu), False, False).ToLower
                ' Stage three discards any query whose condition mentions one of seven other
                ' client fields. The match is a case-insensitive substring test, so a field name
                ' appearing inside a longer identifier also discards the query.
                If (Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) And _
                 Not sqlcdtion.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower)) Then
                    listCondition.Add(qu)
                End If
            Next

            ' Every grouped query referenced a forbidden field, giving the third message.
            If (listCondition.Count = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim flagOk As Boolean = False
            Dim errSQLQ1 As String
            Dim errSQLQ2 As String
            Dim sqlRes As String
            For Each qu As Microsoft.Office.Interop.Access.Dao.QueryDef In listCondition
                ' Removing the "<clients table>." qualifier lets "t.nom" and "nom" compare equal
                ' against the unqualified patterns below.
                sqlRes = myQuery.formatSQLString(myQuery.getSQLCondition(qu), False, False).ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "")

                ' Expected condition with the name field in the IN list and the address as second
                ' group key. For a name field nom and an address field adr, it reads "where nom in
                ' select nom from <table> as tmp group by nom,adr having count*>1 and adr = adr".
                errSQLQ1 = "where " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & " in select " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower _
                 & " from " & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & " as tmp group by " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower _
                & "," & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower & " having count*>1 and " & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower _
                & " = " & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower

                ' The same pattern with the roles of name and address swapped, so either field
                ' order is accepted; its double space before "and" has no effect because all
                ' spaces are stripped before the comparison.
                errSQLQ2 = "where " & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower & " in select " & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower _
                & " from " & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & " as tmp group by " & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower _
                & "," & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & " having count*>1  and " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower _
                & " = " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower

                ' Spaces are removed from both sides, so only spacing may differ; word order, the
                ' missing parentheses and every other character must match exactly. The first
                ' query that matches either pattern ends the search.
                If (sqlRes.Replace(" ", "").Contains(errSQLQ1.Replace(" ", "")) Or sqlRes.Replace(" ", "").Contains(errSQLQ2.Replace(" ", ""))) Then
                    flagOk = True
                    Exit For
                End If
            Next

            ' The final failure reuses the Html_Response_B message from stage two.
            If (flagOk = False) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when a query passed all four stages.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_Test_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after grading: it restores database settings, closes the working file and any
    ''' other files, restores user settings, then closes everything left in the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
            Dim res As Base.AssignedUnit.ReadyState
            res = My.Component.TestComplete.CommonTasks()
            ' A None state from CommonTasks triggers an early close of the working folder's files,
            ' and that call's result then decides whether to continue. Any state other than Ok or
            ' None falls through unchanged and is returned at the check below.
            Select Case res.ReadyState
                Case Base.AssignedUnit.ReadyState.EnuReadyState.Ok
                    'nothing to do
                Case Base.AssignedUnit.ReadyState.EnuReadyState.None
                    res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return res
                    End If
                Case Else
                    'nothing to do
            End Select

            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Database settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            res = My.Component.TestComplete.CloseOtherFiles()
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs again after the other files are closed, so anything the earlier steps reopened
            ' in the working folder is also closed before finalTasks.
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Receives the working folder through the Paths
            ' property, which wraps pioPaths.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = CType(enuExceptionNumber.AU1x6614_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
