' Runs one graded Access exercise as a fixed sequence of stages: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit empties the working folder and saves user settings into
' userParameters. Init copies the source database there and opens it, and InitComplete opens the
' target query in design view. PreTest checks that state, Test grades the query from its DAO type
' and SQL text, and TestComplete restores the saved settings and closes the files. Each stage
' brackets its work with DebutTrace/FinTrace and wraps unexpected exceptions in a
' WindowsApplicationException carrying that stage's error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' The stages depend on one another in order. Init needs the emptied working folder from PreInit,
''' PreTest and Test need the database Init opened, and TestComplete restores what PreInit saved.
''' </summary>
Friend Class AU1x8616
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is filled by SaveRegistryValues and SaveParamUser in PreInit and handed
    ''' later to RestoreParamDatabase and RestoreParamUser in TestComplete. Replacing it between
    ''' stages would restore values other than those saved.
    ''' </summary>
    Private userParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Used only in PreInit, to empty the working folder before anything is copied into it.
    ''' </summary>
    Private common As New AssignedUnits.Tools.Common
    Private dialogbox As New AssignedUnits.Tools.DialogBox

    ''' <summary>
    ''' Holds consecutive numbers, one per stage, assigned as ErrorNumber on the wrapper exception
    ''' so a logged failure shows which stage raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8616_preinit_error = 74685708
        AU1x8616_init_error = 74685709
        AU1x8616_initcomplete_error = 74685710
        AU1x8616_pretest_error = 74685711
        AU1x8616_test_error = 74685712
        AU1x8616_testcomplete_error = 74685713
    End Enum

#Region "Pre Initialize Step"
    Dim initFieldClientsTable As New AssignedUnits.Tools.MyListOfString
    Dim initFieldCommandesTable As New AssignedUnits.Tools.MyListOfString

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property
#End Region

#Region "myfunction"

    ''' <summary>
    ''' Used in Test to normalise the query's SQL text before it is searched for the INTO target.
    ''' </summary>
    Dim myQuery As New AssignedUnits.Tools.MyQuery

#End Region

    ''' <summary>
    ''' Backed by pioPaths. The stages read WorkingFolder and SourceFilePath from it and look up the
    ''' working database path by resource key such as "File_DestinationName_1".
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Inits files and registry before beginning of assigned unit. (Launch Class)
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path below calls FinTrace, so each DebutTrace gets a matching end trace
        ' whether the stage returns early, succeeds or throws.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Any ReadyState other than Ok is returned as-is, and no later step runs, so nothing
            ' on disk or in the registry has changed yet.
            Dim returnValue As ReadyState = My.Component.PreInit.initAU(Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If

            returnValue = My.Component.PreInit.IsValidApplication()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If
            'La destination peut ne pas etre vide
            common.emptyTheFolder(Paths.WorkingFolder)
            ' Once the working folder is empty, registry values and then user parameters are
            ' captured in userParameters before the common and final tasks run, so TestComplete
            ' can put them back.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception already of the plugin type is rethrown unchanged, keeping its own error
            ' number and stack, rather than being wrapped twice.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and kept as the inner exception,
            ' given this stage's error number, logged and thrown.
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_preinit_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw autreException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded, so the final ready state comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

#Region "Initialize Step"
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on both the success and the
        ' failure path.
        Dim oFileInfoSource As Client.Plugin.Base.Component.FileInfos
        Try
            'Ajouter les ressources du peigne 3
            Dim returnValue As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnValue
            End If

            ' One folder pair (source to working folder) holds one file mapping whose source and
            ' destination names come from the resources. After the copy, the destination file is
            ' the working database.
            Dim oFoldersInfoSource As New Client.Plugin.Base.Component.FolderInfos()
            oFoldersInfoSource.SourceFolder = Paths.SourceFilePath
            oFoldersInfoSource.DestinationFolder = Paths.WorkingFolder

            oFileInfoSource = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
            My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFoldersInfoSource.FileInfosList.Add(oFileInfoSource)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfoSource, False)

            'Base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' Runs only after the copied database is open in Access. PreTest later checks that the
            ' same path is the open database.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_init_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw autreException
        Finally
            ' Runs on every exit from the Try, including when an exception is thrown.
            oFileInfoSource = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete Step"
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim returnValue As ReadyState = My.Component.InitComplete.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnValue
            End If

            ' Selects the query named by var_queryClients_Name and opens it in design view for
            ' editing. PreTest and Test both look up this same name.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            ' This result is checked separately, so a non-Ok result from the final tasks stops the
            ' stage before the base class runs.
            returnValue = My.Component.InitComplete.FinalTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_initcomplete_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw autreException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Returns the base InitComplete result once both task groups returned Ok.
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pre Test Step"
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Tâches communes
            Dim returnValue As ReadyState = My.Component.PreTest.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Access is activated before the checks below, several of which look at open and
            ' active objects.
            My.Component.ApplicationManager.Activate()

            'Fichier est ouvert et état du fichier
            returnValue = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Objet existe
            returnValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Edition de la validation
            returnValue = My.Component.PreTest.IsInEditMode(False)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Mode de la table source
            returnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Mode de la requete attendue
            returnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Takes both the query name and the source table name, so it checks the query against
            ' the table.
            returnValue = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            'Tâches finales
            returnValue = My.Component.PreTest.FinalTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_pretest_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw autreException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test Step"
    ''' <summary>
    ''' Grades the query by its kind and, for a make-table query, by its INTO clause. An Ok return
    ''' means the grading ran, not that the answer was right; only Score and Message carry the
    ''' grade.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        'initialiser les variables
        Dim messageResul As String = String.Empty
        ' The result is replaced before the Try, so the caller receives a fresh Result even when
        ' an exception follows. Score stays at its default unless the success path sets it.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim SRF As QueryDef

        'Debut du test (Debut Trace)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'executer les differentes fonctions

            SRF = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
            ' The query definition is read from the open database by the same resource name. Each
            ' DAO query type maps to a resource label substituted for "#1" in Html_Response_SRF;
            ' for example, dbQUpdate inserts the var_update_Type text.
            Select Case SRF.Type

                Case QueryDefTypeEnum.dbQSelect
                    'ici c'est une requete simple de selection
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_selection_Type"))

                Case QueryDefTypeEnum.dbQCrosstab
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_analyse_Type"))

                Case QueryDefTypeEnum.dbQDelete
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_delete_Type"))

                Case QueryDefTypeEnum.dbQUpdate
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_update_Type"))

                Case QueryDefTypeEnum.dbQAppend
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_add_Type"))

                ' Make-table is the only type that goes on to the SQL checks, so it needs no
                ' message here.
                Case QueryDefTypeEnum.dbQMakeTable
                    'ici c'est une requete creation
                    messageResul = ""

                Case QueryDefTypeEnum.dbQDDL
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_data_Type"))

                Case QueryDefTypeEnum.dbQSQLPassThrough
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_direct_Type"))

                Case QueryDefTypeEnum.dbQSetOperation
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_union_Type"))

                Case QueryDefTypeEnum.dbQAction
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_action_Type"))

                ' Any type value not listed above, for example a combined flag value, gets the
                ' var_unknown_Type label.
                Case Else
                    messageResul = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_unknown_Type"))
            End Select

            ' Every non-make-table query ends here with its type message and the default score.
            If SRF.Type <> QueryDefTypeEnum.dbQMakeTable Then
                result.Message = messageResul
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The SQL is normalised and lowercased, and leftText keeps everything before the first
            ' " from". For example, "select id into newtab from clients" gives "select id into
            ' newtab". With no " from", IndexOf returns -1, Substring throws, and the error is
            ' wrapped as a test error.
            Dim SQLText As String = myQuery.formatSQLString(SRF.SQL, False, False).ToLower
            Dim leftText As String = SQLText.Substring(0, SQLText.IndexOf(" from"))

            'Une requète avec un Insert Case est utilisée pour la création de la table 
            If Not (leftText.EndsWith(String.Format(" into {0}", My.Component.Resources.AuResources.GetStringValue("var_tableCreate_Name").ToLower)) OrElse leftText.Contains(String.Format(" into {0} ", My.Component.Resources.AuResources.GetStringValue("var_tableCreate_Name").ToLower))) Then
                ' The lowercased var_tableCreate_Name must follow " into " either at the very end
                ' of leftText or followed by a space. With a table named newtab, "select * into
                ' newtab" and "select * into newtab in 'x.accdb'" pass, while "select * into
                ' newtab2" fails and gets Html_Response_B.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A standalone " in " before FROM, as in an INTO ... IN external database clause, gets
            ' Html_Response_C even though the target table name matched.
            If leftText.Contains(" in ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when the query is make-table, targets the expected table
            ' and has no " in " before FROM.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Si erreur Windows Application on lance la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Si exception autreson on crée une erreur Type indiquant le nom de la classe ou cette erreur se produit
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_test_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw autreException
        End Try

        'l'exit function apres que les fonctions ont été executé avec succes
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' This is the same Ok state the earlier branches return; those branches differ only in the
        ' message and score.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete Step"

    ''' <summary>
    ''' Undoes the setup in an order that restores database parameters before closing the working
    ''' file, and user parameters before the final close of the working folder's files.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim returnValue As ReadyState = My.Component.TestComplete.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None result from the common tasks still closes the files in the working
                ' folder. A failure of that close takes precedence over None, and any other non-Ok
                ' result is returned without closing.
                If returnValue.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeValue As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If
            ' Uses the values PreInit stored in userParameters, so PreInit must have run for this
            ' restore to have saved data.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' The first non-Ok result among the closing steps is returned, and the steps after it
            ' are skipped.
            returnValue = My.Component.TestComplete.CloseOtherFiles()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If
            ' Runs only after every file in the working folder has closed successfully.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim autreException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            autreException.ErrorNumber = enuExceptionNumber.AU1x8616_testcomplete_error
            Trace.TraceError("Error : " & autreException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw autreException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returns the base TestComplete result only when all restore and close steps succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
