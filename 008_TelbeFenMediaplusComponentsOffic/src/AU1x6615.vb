' Grades one Access exercise through six overridden lifecycle phases, PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each returning a ReadyState. PreInit checks the application,
' empties the working folder and saves user parameters. Init copies the exercise database into
' that folder and opens the copy. InitComplete opens the target query in design view, and PreTest
' checks that the database and query can still be graded. Test scores the query by its DAO type,
' and TestComplete restores the parameters and closes files. The userParameters field and the
' Paths property carry state from the first phase to the last.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.My
Imports Microsoft.Office.Interop.Access.Dao
''' <summary>
''' Every phase follows one pattern. It opens a trace with DebutTrace and returns the first helper
''' ReadyState that is not Ok, without calling the base method. It closes the trace with FinTrace on
''' every exit path. It rethrows WindowsApplicationException unchanged and wraps any other exception
''' with the phase's own error number. A phase falls through to the base implementation only when
''' all its steps succeed, except Test, which returns its own Ok state.
''' </summary>
Class AU1x6615
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions so a caller can tell which phase failed. Only
    ''' the first member has an explicit value and the rest count up by one, so Init is 44507322,
    ''' InitComplete 44507323, PreTest 44507324, Test 44507325 and TestComplete 44507326.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6615_PreInit_Error = 44507321    'errors from 44507321 to 44509320 are reserved for this class
        AU1x6615_Init_Error         'AU1x6615 Init procedure
        AU1x6615_InitComplete_Error     'AU1x6615 InitComplete procedure
        AU1x6615_PreTest_Error      'AU1x6615 PreTest procedure
        AU1x6615_Test_Error         'AU1x6615 Test procedure
        AU1x6615_TestComplete_Error     'AU1x6615 TestComplete procedure

    End Enum

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, then handed to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete. The same instance must therefore
    ''' live across all phases for the saved settings to be restored.
    ''' </summary>
    Dim userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters 'used to save user parameters
    ''' <summary>
    ''' Used only in PreInit, to empty the working folder before Init copies the exercise file into
    ''' it.
    ''' </summary>
    Dim common As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
    Dim dialogbox As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.DialogBox
    Dim initFieldClientsTable As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.MyListOfString
    Dim initFieldCommandesTable As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.MyListOfString
    Dim myQuery As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.MyQuery

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Gives the phases their folders and files through pioPaths. WorkingFolder is emptied in
    ''' PreInit, receives the copy in Init and has its files closed in TestComplete. Indexing with
    ''' File_DestinationName_1 gives the database file that Init opens and that PreTest and
    ''' TestComplete check and close.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return pioPaths
        End Get

        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = Value
        End Set

    End Property


    ''' <summary>
    ''' Prepares the session before any file is touched. Only the two validation steps can stop the
    ''' phase with a non-Ok state. The later steps are called as statements whose results are not
    ''' checked, so their failures surface only as exceptions.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'tasks needed at begining of each logical task
            Dim lars As Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.initAU(Me.Resources)
            ' When initAU reports any state other than Ok, that state is returned to the caller as
            ' is and nothing below runs, so the working folder and saved parameters are left
            ' untouched.
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lars
            End If

            'is this application valid for this action
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.IsValidApplication
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lars
            End If

            'empty the working dir
            common.emptyTheFolder(Paths.WorkingFolder)

            'save user parameters
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Runs after the working folder has been emptied and the registry values saved.
            ' SaveParamUser and FinalTasks then receive the same userParameters instance that
            ' TestComplete later restores from.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.CommonTasks()

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.SaveParamUser(userParameters)

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.FinalTasks(userParameters)


        Catch appex As WindowsApplicationException

            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with a bare Throw to keep that number and the original stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the PreInit number 44507321 so callers see one
            ' exception type; the original exception stays available as the inner exception.
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_PreInit_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both validation checks returned Ok and no exception was thrown; the
        ' base class then decides the final PreInit state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder and opens the
    ''' copy in Access, so all later phases work on the copy and never on the source file.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lcls_FileInfos As FileInfos
        Dim lcls_FolderInfos As FolderInfos

        Try
            'tasks needed at begining of each logical task
            Dim lars As Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Init.CommonTasks(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return lars
            End If

            'copy files to workingFolder
            lcls_FolderInfos = New FolderInfos
            ' The copy goes from Paths.SourceFilePath to Paths.WorkingFolder. The source and
            ' destination file names come from the File_SourceName_1 and File_DestinationName_1
            ' resources, and the same destination key later names the database to open.
            lcls_FolderInfos.SourceFolder = Paths.SourceFilePath
            lcls_FolderInfos.DestinationFolder = Paths.WorkingFolder
            lcls_FileInfos = New FileInfos(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            lcls_FolderInfos.FileInfosList.Add(lcls_FileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lcls_FolderInfos, False)

            'open the working database
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'final task for this logical action
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Init.FinalTasks()

        Catch appex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_Init_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appex

        Finally
            ' The locals are cleared on every path, whether the phase returns early, succeeds or
            ' throws.
            lcls_FileInfos = Nothing
            lcls_FolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only after the copy, the database open and FinalTasks all completed without an
        ' exception.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Puts the target query in front of the user by selecting it in the navigation pane and then
    ''' opening it in design view for editing. PreTest later requires it to be open and active.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'tasks needed at begining of each logical task
            Dim lars As Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.InitComplete.CommonTasks()
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lars
            End If

            'open the query to be able to analyse it
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), True)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.OpenQuery(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            'final task for this logical action
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from FinalTasks is returned instead of the base result, even though
            ' the query is already open at this point.
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lars
            End If

        Catch appex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' Uses the same message text as Init but the InitComplete number 44507323, so only the
            ' number tells the two phases apart.
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_InitComplete_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks, in a fixed order, that the working database and the target query are in a state Test
    ''' can read. The phase returns the first non-Ok state, so Test runs only after every check has
    ''' passed.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tasks needed at the begining of the new read only action.
            Dim lars As Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.CommonTasks
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            ' Activate runs before the state checks below, which look at which database and
            ' objects are open and active.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' Checks against the same Paths entry that Init opened, so any other database being
            ' current does not count.
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            'to be sure that the query is present if we have made the initcomplete and that the sql view is open
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectExist(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            ' Existing is not enough: the query must also be open and then be the active object,
            ' which matches what InitComplete set up by opening it in design view.
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectOpened(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectActivated(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsInEditMode(False)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            ' The valid-mode check runs first for the Clients table and then for the query, and
            ' each one stops the phase on its own non-Ok state.
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsValidMode(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsValidMode(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            'is the supclients request ok
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.SourceQueryOK(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

            'Tasks needed at the end of the new read only action.
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.FinalTasks()
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lars
            End If

        Catch appex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_PreTest_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades by query type alone. The query named by var_querySupClients_Name is read from
    ''' CurrentDb, and only a delete query earns a score. Every other type gets a message naming the
    ''' type found, and the score is not set.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim feedback As String = ""
        ' result is replaced before the Try, so even when an exception is thrown the caller's
        ' variable already points to a new Result rather than the one passed in.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'get the selected type of the query
            Dim l_queryDef As QueryDef = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"))
            ' Each listed type fills the Html_Response_A template by replacing its #1 placeholder
            ' with a type label. For example, an update query gives the template with #1 replaced
            ' by the var_update_Type text. Types not listed fall into Case Else with the
            ' var_unknown_Type label.
            Select Case DirectCast(l_queryDef, Dao.QueryDef).Type
                Case DAO.QueryDefTypeEnum.dbQSelect
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_selection_Type")) 'la requete sélectionnée est une requête Sélection
                Case DAO.QueryDefTypeEnum.dbQCrosstab
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_analyse_Type")) 'la requete sélectionnée est une requête Analyse croisée
                Case DAO.QueryDefTypeEnum.dbQDelete
                    ' The delete case leaves feedback empty because the delete branch below never
                    ' reads it and sends HtmlWellDone instead.
                    feedback = "" 'la requete sélectionnée est une requête Suppression
                Case DAO.QueryDefTypeEnum.dbQUpdate
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_update_Type")) 'la requete sélectionnée est une requête Mise à jour
                Case DAO.QueryDefTypeEnum.dbQAppend
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_add_Type")) 'la requete sélectionnée est une requête Ajout
                Case DAO.QueryDefTypeEnum.dbQMakeTable
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_create_Type")) 'la requete sélectionnée est une requête Création de table
                Case DAO.QueryDefTypeEnum.dbQDDL
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_data_Type")) 'la requete sélectionnée est une requête de definition de données
                Case DAO.QueryDefTypeEnum.dbQSQLPassThrough
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_direct_Type")) 'la requete sélectionnée est une requête SQL direct
                Case DAO.QueryDefTypeEnum.dbQSetOperation
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_union_Type")) 'la requete sélectionnée est une requête Union
                Case 240
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_action_Type")) 'la requete sélectionnée est une requête de commande d'action
                Case Else
                    feedback = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("var_unknown_Type"))
            End Select

            ' The type is read a second time to pick the outcome. For any type other than delete,
            ' the phase ends here with Ok and the type message. A wrong answer is therefore still
            ' a normal, successful run of Test.
            If DirectCast(l_queryDef, Dao.QueryDef).Type <> QueryDefTypeEnum.dbQDelete Then
                result.Message = feedback
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' This is the only path that sets a score. Control then leaves the If and reaches
                ' the final trace, tagged Ok.
                result.Score = 100
                result.Message = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch appex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            ' Wrapped with the Test number 44507325; by then the caller's result has already been
            ' replaced with a new one.
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_Test_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appex

        End Try

        ' Reached only for a delete query. The trace tag Ok here differs from the Html_Response_A
        ' tag on the other branch, which tells the two outcomes apart in the trace.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes what PreInit and Init set up. It restores database settings, closes the working file
    ''' and the other open databases, restores user settings, then closes what is left in the
    ''' working folder before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim lars As Base.AssignedUnit.ReadyState
        Try
            'tasks needed at begining of each logical task
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CommonTasks()
            ' A None state from CommonTasks is handled apart from other failures. The files in the
            ' working folder are still closed before returning, and if that closing fails its
            ' state is returned instead of None. Any other non-Ok state is returned with nothing
            ' closed.
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lars.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim larsJalralor As Base.AssignedUnit.ReadyState
                    larsJalralor = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If larsJalralor.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return larsJalralor
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lars
            End If

            ' Database settings are restored before the working file is closed, and user settings
            ' are restored only after all other databases are closed.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamDatabase(userParameters)


            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'close all database except the one closed above
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseOtherFiles()
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lars
            End If

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The same folder cleanup the None case performs above. Here it is the last checked
            ' step, so its failure skips finalTasks and the base call.
            lars = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If lars.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lars
            End If

            'final tasks for the testComplete
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch appex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            ' Wrapped with the TestComplete number 44507326; steps after the failing one, such as
            ' restoring user settings, do not run.
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appex.ErrorNumber = enuExceptionNumber.AU1x6615_TestComplete_Error
            Trace.TraceError("Error : " & appex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only after every checked step returned Ok; the base class then gives the final
        ' state.
        Return MyBase.TestComplete

    End Function

End Class
