' Runs one assessment unit against an Access database through the phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, handing most shared work to the My.Component
' helpers. In each phase a helper result that is not Ok is returned at once and skips the rest of
' that phase. PreInit saves user and registry settings into userParams and TestComplete restores
' them. InitComplete records field lists that PreTest checks again, so the phases must run in
' order on the same instance. Test looks through the saved queries of the copied database for a
' LEFT JOIN between the two configured tables that filters on a field being null.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports FrameWork = TelbeFen.Mediaplus.Client.Plugin.Base
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class AU1x6613

    Inherits AssignedUnitModel

#Region "Properties"

#Region "Public Properties"

    ''' <summary>
    ''' Returns System.Guid.Empty on every instance, whatever its state.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Reads and writes pioPaths; Init, PreTest and TestComplete use its WorkingFolder and
    ''' SourceFilePath members and index it with the "File_DestinationName_1" resource key to find
    ''' the copied database.
    ''' </summary>
    Protected Overloads Property Paths() As Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so the same instance must live from PreInit
    ''' through TestComplete.
    ''' </summary>
    Private userParams As New UserParameters
    Private commonTool As New Tools.Common
    Private dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Empty until InitComplete replaces it with the field names of the clients table; if PreTest
    ''' runs without InitComplete, FieldTableOK receives this empty list.
    ''' </summary>
    Private initFieldClientsTable As New MyListOfString
    Private initFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test, to normalise query SQL and to pull out the table list and the condition
    ''' of each query.
    ''' </summary>
    Private queryTool As New MyQuery

#End Region

#End Region

#Region "Public Methods"

#Region "PreInit"

    ''' <summary>
    ''' The two checks run in order (resources through initAU, then the application), and the first
    ''' state that is not Ok is returned before the working folder is touched or any setting is
    ''' saved.
    ''' </summary>
    Public Overrides Function PreInit() As FrameWork.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim auState As FrameWork.AssignedUnit.ReadyState

            auState = My.Component.PreInit.initAU(Me.Resources)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return auState
            End If

            auState = My.Component.PreInit.IsValidApplication
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return auState
            End If

            ' Emptying the working folder here comes before Init copies the source file into it.
            commonTool.emptyTheFolder(Me.Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParams)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParams)

            My.Component.PreInit.FinalTasks(userParams)

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped with this class name and the PreInit error number and
            ' logged through Trace.TraceError, so callers only ever see
            ' WindowsApplicationException from this phase.
            Dim wae = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the final state then comes from the base
        ' class.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the source database into the working folder and opens the copy in Access, so later
    ''' phases work on the copy and not on the source file.
    ''' </summary>
    Public Overrides Function Init() As FrameWork.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim infosFile As FrameWork.Component.FileInfos
        Dim infosFiles As FrameWork.Component.FolderInfos
        Try
            Dim auState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return auState
            End If

            ' One FolderInfos describes the copy from SourceFilePath to WorkingFolder, and it
            ' holds a single FileInfos pair whose source and destination names come from resource
            ' keys.
            infosFiles = New FrameWork.Component.FolderInfos
            infosFiles.SourceFolder = Me.Paths.SourceFilePath
            infosFiles.DestinationFolder = Me.Paths.WorkingFolder

            infosFile = New FrameWork.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            infosFiles.FileInfosList.Add(infosFile)
            FrameWork.Component.FileSystem.FileCopy(infosFiles)

            ' Opens the copy, located through the same destination resource key, with Exclusive
            ' set to False and an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Catch ex As System.Exception
            Dim wae = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_Init_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            infosFile = Nothing
            infosFiles = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Takes a baseline of the two tables' fields after the database is open, for PreTest to check
    ''' against later.
    ''' </summary>
    Public Overrides Function InitComplete() As FrameWork.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim auState As FrameWork.AssignedUnit.ReadyState

            auState = My.Component.InitComplete.CommonTasks()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return auState
            End If

            ' Selects the query named by "var_QuerySelect" with InDatabaseWindow set to True, so
            ' the selection happens in the database window rather than in an open object.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_QuerySelect"), True)
            ' Both lists replace the empty ones created with the fields; they are read only by
            ' FieldTableOK in PreTest.
            initFieldClientsTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            initFieldCommandesTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)

            auState = My.Component.InitComplete.FinalTasks()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return auState
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim wae = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks run in a fixed order, and each stops the phase with its own state when it is not Ok:
    ''' database open, both tables present, edit mode, each table's mode, each table's fields, then
    ''' final tasks.
    ''' </summary>
    Public Overrides Function PreTest() As FrameWork.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim auState As FrameWork.AssignedUnit.ReadyState

            auState = My.Component.PreTest.CommonTasks()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            ' Access is activated before any check on the open database runs.
            My.Component.ApplicationManager.Activate()

            auState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.IsInEditMode(False)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            ' Compares the clients table with the baseline taken in InitComplete, so a table that
            ' changed after that snapshot can fail here.
            auState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldClientsTable)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldCommandesTable)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.FinalTasks()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return auState
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        Catch ex As System.Exception
            Dim wae = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

    ''' <summary>
    ''' Gives a score of 100 only when some saved query joins the clients table to the commandes
    ''' table with a LEFT JOIN and filters on the client code field being null; in every other
    ''' outcome the result gets an explanatory message and the state is still Ok.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As FrameWork.AssignedUnit.ReadyState

        Dim listeQuery As New List(Of DAO.QueryDef)

        ' Assigned before the Try block, so the caller's ByRef variable always holds a fresh
        ' Result, even when an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Each QueryDef's SQL is normalised by formatSQLString and lowercased before the
            ' search, so "LEFT JOIN" in any letter case matches; the surrounding spaces stop the
            ' phrase from matching inside a longer word.
            For Each query As DAO.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                If queryTool.formatSQLString(query.SQL, False, False).ToLower.Contains(" left join ") Then
                    listeQuery.Add(query)
                End If
            Next

            ' When no query contains a LEFT JOIN, only message A is set; Score keeps whatever
            ' value a new Result starts with.
            If listeQuery.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New FrameWork.AssignedUnit.ReadyState(FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim isOK As Boolean = False
            For Each q As DAO.QueryDef In listeQuery
                Dim listeTables = queryTool.getTables(q)
                ' A query must have exactly two tables, clients first and commandes second,
                ' compared without regard to case; the same two tables in the other order are
                ' rejected.
                If listeTables.Count = 2 Then
                    If listeTables(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower And _
                        listeTables(1).ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name").ToLower Then
                        ' The condition is normalised, lowercased and has every "where " removed.
                        ' For example, with field name F, a condition "WHERE T.F Is Null" becomes
                        ' "t.f is null", which contains "f is null" and so is accepted.
                        Dim sc = queryTool.formatSQLString(queryTool.getSQLCondition(q), False, False).ToLower.Replace("where ", "")
                        If sc.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") Or _
                           sc.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") Then
                            ' The first query that matches is enough, and the loop stops there.
                            isOK = True
                            Exit For
                        End If
                    End If
                End If
            Next

            ' One or more LEFT JOIN queries exist but none has the right tables and null filter,
            ' so message B is reported instead of message A.
            If isOK = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New FrameWork.AssignedUnit.ReadyState(FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score and the well-done message are set only when a query matched.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim wae = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_Test_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New FrameWork.AssignedUnit.ReadyState(FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#Region "TestComplete"

    ''' <summary>
    ''' Undoes the setup: it restores the saved parameters, closes the working file and any other
    ''' files, then runs the final tasks on the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As FrameWork.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim auState = My.Component.TestComplete.CommonTasks()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes every file in the working folder
                ' first. If that closing is not Ok, its state is returned in place of the None
                ' state.
                If auState.ReadyState = FrameWork.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return auState
            End If

            ' Database parameters are restored before the working file is closed, and user
            ' parameters only after the other files are closed; each uses the userParams filled in
            ' PreInit.
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            auState = My.Component.TestComplete.CloseOtherFiles()
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return auState
            End If

            My.Component.TestComplete.RestoreParamUser(userParams)

            auState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If auState.ReadyState <> FrameWork.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return auState
            End If

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        Catch ex As System.Exception
            Dim wae = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6613_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Private Enums"

    ''' <summary>
    ''' Each phase has its own consecutive number, which is set on the exception that wraps an
    ''' unexpected error in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6613_PreInit_Error = 44507309
        AU1x6613_Init_Error = 44507310
        AU1x6613_InitComplete_Error = 44507311
        AU1x6613_PreTest_Error = 44507312
        AU1x6613_Test_Error = 44507313
        AU1x6613_TestComplete_Error = 44507314
    End Enum

#End Region

End Class
