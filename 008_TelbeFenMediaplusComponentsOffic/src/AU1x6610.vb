' Grades an Access exercise: the user must build a select query over the clients table that counts
' the field named by var_fieldCodeCli_Name and groups by the one named by
' var_fieldDepartement_Name. The engine calls the overridden phases in order, and each phase
' passes back the first non-Ok ReadyState it gets from a helper. PreInit saves the user's Access
' settings into userParameters and empties the working folder. Init copies the source database
' into that folder and opens it. InitComplete records the clients table's fields and opens the
' query in design view, PreTest checks that setup, and Test reads the saved query and picks a
' feedback message. TestComplete restores the saved settings and closes the files.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Each phase override has the same shape: open a trace, run the My.Component helpers for that
''' phase, close the trace on every exit path, and return the base-class phase result only when
''' nothing stopped early.
''' </summary>
Friend Class AU1x6610
    Inherits AssignedUnitModel

#Region "Declaration des constantes"
    ''' <summary>
    ''' Each catch block puts one of these numbers on the exception it wraps, so a logged error
    ''' shows which phase failed. InitComplete reuses the Init message text, so only the number
    ''' tells those two apart.
    ''' </summary>
    Private Enum enuExceptionNumber
        '--AU1x6610_PreInit_Error 		 --> 		Une erreur est survenue durant la phase de pré - initialisation de la classe :
        AU1x6610_PreInit_Error = 44507291
        '--AU1x6610_Init_Error 		 --> 		Une erreur est survenue durant la phase d'initialisation de la classe :
        AU1x6610_Init_Error = 44507292
        '--AU1x6610_InitComplete_Error 		 --> 		Une erreur est survenue durant la phase d'initialisation de la classe :
        AU1x6610_InitComplete_Error = 44507293
        '--AU1x6610_PreTest_Error 		 --> 		Une erreur est survenue durant la phase de pré-test de la classe :
        AU1x6610_PreTest_Error = 44507294
        '--AU1x6610_Test_Error 		 --> 		Une erreur est survenue durant la phase du test de la classe :
        AU1x6610_Test_Error = 44507295
        '--AU1x6610_TestComplete_Error 		 --> 		Une erreur est survenue durant la phase du testcomplete de la classe :
        AU1x6610_TestComplete_Error = 44507296

    End Enum
#End Region

#Region "declarations des membres"
    ''' <summary>
    ''' This one instance is filled during PreInit by SaveRegistryValues, SaveParamUser and
    ''' FinalTasks, and read back in TestComplete by RestoreParamDatabase and RestoreParamUser.
    ''' Replacing it between phases would lose the values that TestComplete restores.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used in PreInit to empty the working folder and in InitComplete to read the clients table's
    ''' field names.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Filled in InitComplete, before the user edits anything, and handed to PreTest.FieldTableOK
    ''' as the reference list of the clients table's fields.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Parses the QueryDef in Test: its field list, formatted SQL, conditions, HAVING clause and
    ''' groupings.
    ''' </summary>
    Dim myQuery As New Tools.MyQuery
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property


    ''' <summary>
    ''' Wraps the inherited pioPaths. Besides WorkingFolder and SourceFilePath, it is indexed by the
    ''' resource key "File_DestinationName_1" to get the full path of the copied database.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " methodes "
    'Méthodes permettant de gérer les étapes de la classe 
    'chaque fonction  d'étape est appelée par le moteur dans l'ordre suivant:
    'PreInit(), Init(), InitComplete(), PreTest(), Test(), TestComplete()
    'en l'absence d'exception et jusqu'à la fin.

    Public Overrides Function PreInit() As ReadyState
        ' Every return below is preceded by FinTrace, so each DebutTrace has a matching close,
        ' including on early returns and rethrows.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Initialise les paramètres communs de l'application
            Dim state As ReadyState = My.Component.PreInit.initAU(Resources)
            ' The resources must load first, because the later steps read their settings. A non-Ok
            ' state stops the phase before anything on disk or in Access is changed.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Teste le type d'application Access
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Videz le ficher destination de ses fichiers existants
            common.emptyTheFolder(Me.Paths.WorkingFolder)
            'Sauvegarde la location Access
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'Applique les paramétres de sécurité d'Access
            My.Component.PreInit.CommonTasks()
            'Sauvegarde les paramétres de l'utilisateur Access
            My.Component.PreInit.SaveParamUser(userParameters)
            ' SaveRegistryValues runs before CommonTasks, so it reads the registry values before
            ' CommonTasks applies Access's security settings. The working folder is emptied first
            ' so that the copy made in Init lands in an empty folder.
            My.Component.PreInit.FinalTasks(userParameters)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so that its own ErrorNumber is
            ' kept; only other exceptions are wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_PreInit_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' These are declared outside the Try so that the Finally block can clear them on every
        ' exit path, including the early return.
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try
            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Ouvrir, là le fichier de base de données Access
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder
            ' One source/destination name pair is read from resources, so only that single
            ' database file is copied from SourceFilePath into WorkingFolder.
            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)
            'Ouverture du fichier
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()
            '--------------------------------------------------------------------------------------------------              
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_Init_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waExp
        Finally
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' If CommonTasks returns a non-Ok state, the query is not selected and the field
            ' snapshot is not taken, so PreTest would see an empty initFieldTable if the engine
            ' went on anyway.
            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            'selectionner la requete dans la base objet
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)
            'Lecture des champs de la table clients
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            'Ouverture de la requête
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)
            ' Opening the query in design view with acEdit comes before FinalTasks, so whatever
            ' FinalTasks checks sees the query already open.
            state = My.Component.InitComplete.FinalTasks()

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_InitComplete_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Brings Access to the front before the checks, some of which look at which object is
            ' active.
            My.Component.ApplicationManager.Activate()

            'la base est ouverte ?
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'la table clients existe ?
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'la requete existe ?
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'la requete est ouverte ?
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'la requete est active ?
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'le document est vérrouillé ?
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'mode validé ?
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'mode validé ?
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            'type de la requete ok ?
            state = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), QueryDefTypeEnum.dbQSelect)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'source ok ?
            state = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'champs de la table ok ?
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_PreTest_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' A new Result is assigned to the ByRef argument before anything else, so the caller
        ' always gets a fresh object. Only a full pass sets Score; failed checks set only Message.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            Dim fields As List(Of String)
            Dim Query As QueryDef

            'récupere la requete
            Query = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))
            'lecture des champs de la query
            fields = myQuery.getFields(Query)
            'erreur : rien dans la requete
            If fields.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The lowercased, formatted SQL must contain "count" followed directly by the code
            ' field, either qualified or not, and then " as ". With a table named Clients and a
            ' field named Code, the strings searched for are "countclients.code as " and
            ' "countcode as ". Both searches failing means there is no matching aliased count.
            If (Not myQuery.formatSQLString(Query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ")) _
                And (Not myQuery.formatSQLString(Query.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'erreur : la requete contient un des champs de la table clients
            Dim champs As String
            ' Each selected field is lowercased and tested with Contains against seven
            ' client-detail field names, so this is a substring match. A field named "Town_2"
            ' would match a field name of "Town". The first hit ends the test with response A.
            For Each champs In fields
                If (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower)) Or _
                    (champs.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower)) Then

                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'erreur : la requete contient une ou des conditions
            If myQuery.hasCondition(Query) Or myQuery.hasHaving(Query) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'erreur : la requete ne contient pas de regroupement
            If Not myQuery.hasGroup(Query) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'erreur : le regroupement ne contient pas le champ 'Département' 
            If (Not myQuery.getGroups(Query).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower)) _
                And (Not myQuery.getGroups(Query).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower)) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'erreur : la requete ne contient pas le champs "Departement" 
            If Not fields.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed. This is the only path that sets a score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_Test_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waExp
        End Try
        ' This trace is closed with "Ok" only on full success; each failed check closed its trace
        ' with its own response key before returning.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers a cleanup of the files in the
                ' working folder before returning. A failure in that cleanup takes priority, and
                ' its state is returned instead of None.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' The database settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Fermer le document
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'Fermer tous les autres documents
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            'Restaure les paramétres sauvegardés de l'utilisateur Access

            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Vide le répertoire source des documents Jalralor s'il s'y trouve

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

            '============================================================================================
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            waExp.ErrorNumber = enuExceptionNumber.AU1x6610_TestComplete_Error
            Trace.TraceError("Error : " & waExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waExp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok and no exception was thrown.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
