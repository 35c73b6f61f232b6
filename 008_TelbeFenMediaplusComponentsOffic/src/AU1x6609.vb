' Sets up a copy of an Access database, checks that the database and one saved query are ready,
' and then grades that query's SQL by looking for text patterns. The result is an HTML message and
' a score. A host drives the six lifecycle overrides in order: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each one traces its start and end, stops at the first step that
' is not Ok, and turns any other exception into a numbered WindowsApplicationException. State is
' shared across phases through the class fields. The user-parameter object is saved early and
' restored at the end. The clients-table field list is captured in InitComplete and checked in
' PreTest. The working copy of the database is made in Init and closed in TestComplete.
Option Strict Off
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' The unit's ReadyState answers, and not exceptions, tell the host whether to continue. Graded
''' outcomes are written into the Result passed to Test, and Test returns Ok for every grade,
''' including failing ones.
''' </summary>
Class AU1x6609
       Inherits AssignedUnitModel


#Region " Variables "

       ''' <summary>
       ''' PreInit passes this same instance to SaveRegistryValues, SaveParamUser and FinalTasks,
       ''' and TestComplete passes it to RestoreParamDatabase and RestoreParamUser. Replacing it
       ''' between those phases would hand the restore calls an object the save calls never saw.
       ''' </summary>
       Private userParameters As New Tools.UserParameters
       ''' <summary>
       ''' Helper used for two jobs: emptying the working folder in PreInit and reading the clients
       ''' table's field names in InitComplete.
       ''' </summary>
       Private common As New Tools.Common
       Private dialogbox As New Tools.DialogBox
       ''' <summary>
       ''' Filled in InitComplete from the clients table's field names, then handed to FieldTableOK
       ''' in PreTest. PreTest therefore compares against the field list that existed before any
       ''' user work in that session.
       ''' </summary>
       Private initFieldTable As New Tools.MyListOfString
       ''' <summary>
       ''' Query-parsing helper used only by Test to pull fields, the condition, the groups and the
       ''' HAVING text out of the query's QueryDef.
       ''' </summary>
       Private myQuery As New Tools.MyQuery

#End Region

#Region " Propriétés "

       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
               Return Nothing
           End Get
       End Property

       ''' <summary>
       ''' Shadows the base Paths and reads and writes pioPaths directly. It is used in two ways:
       ''' its folder members (SourceFilePath, WorkingFolder) and its default indexer keyed by
       ''' "File_DestinationName_1", which Init, PreTest and TestComplete use to reach the working
       ''' database.
       ''' </summary>
       Protected Shadows Property Paths() As Component.Paths
           Get
               Return pioPaths
           End Get
           Set(ByVal value As Component.Paths)
               pioPaths = value
           End Set
       End Property

#End Region

#Region " Méthodes "

#Region " PreInit : "

	''' <summary>
	''' Runs InitAU and then the application check, and returns either result at once if it is not
	''' Ok. It then empties the working folder, saves registry values, sets up navigation, saves
	''' user parameters and runs the final tasks. The results of those later calls are not checked.
	''' When every step runs, the base PreInit result is returned.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		'****************************************************
		'début du traçage
		'****************************************************
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

		Try

			'****************************************************
			'traitement commun d'initialisation
               'voir component.PreINit>InitAU
			'****************************************************
               Dim udtResult As AssignedUnit.ReadyState = My.Component.PreInit.InitAU(MyBase.Resources)
               ' Each early return closes the trace first, so every DebutTrace stays paired with
               ' exactly one FinTrace.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return udtResult
			End If

			'****************************************************
			'on teste si la bonne application est lancée 
			'****************************************************
               udtResult = My.Component.PreInit.IsValidApplication()
               ' The working folder is emptied only after both checks pass, so a refused start
               ' leaves it untouched. Because emptying happens here, before Init copies the
               ' database in, the folder holds only that fresh copy when the exercise opens.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return udtResult
			End If

               '****************************************************
               'On vide le dossier de travail 
               '****************************************************
               Call common.emptyTheFolder(Paths.WorkingFolder)

			'****************************************************
			'on sauvegarde les parametres utilisateur 
			'****************************************************
               Call My.Component.PreInit.SaveRegistryValues(userParameters)

			'****************************************************
			'mise en place des naviguations spécifique 
			'****************************************************
               Call My.Component.PreInit.CommonTasks()

			'****************************************************
			'on sauvegarde les parametres utilisateur 
			'****************************************************
               Call My.Component.PreInit.SaveParamUser(userParameters)

			'****************************************************
			'action(s) terminale(s) 
			'****************************************************
               Call My.Component.PreInit.FinalTasks(userParameters)

		Catch exp As WindowsApplicationException

			' A WindowsApplicationException raised by a helper is rethrown with a bare Throw. This
			' keeps its own error number and stack, so it is never wrapped twice.
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw

		Catch ex As Exception

			' Any other exception becomes the inner exception of a new
			' WindowsApplicationException. It is tagged with this phase's number from
			' enuExceptionNumber, logged through Trace.TraceError, and thrown after the trace is
			' closed.
			Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)

			exp.ErrorNumber = enuExceptionNumber.AU1x6609_PreInit_Error
			Trace.TraceError("Error : " + exp.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

			Throw exp

		End Try

		'fin du traçage
		Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

		' Reached only when no step returned early or threw, so the final state comes from the
		' base class.
		Return MyBase.PreInit

	End Function

#End Region

#Region " Init : "

	''' <summary>
	''' Runs the common Init tasks, then copies one source file from Paths.SourceFilePath into the
	''' working folder. It opens that copy as Access's current database, non-exclusively, and runs
	''' the final Init tasks. Everything after the first call depends on it returning Ok.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState

		'****************************************************
		'Début du traçage
		'****************************************************
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

		' Declared outside the Try so that the Finally block can clear them on every exit path.
		Dim myFileInfos1 As FileInfos = Nothing
		Dim myFolderInfos As FolderInfos = Nothing

		Try

			'****************************************************
			'traitement commun d'initialisation
               'voir component.Init>CommonTAsks
			'****************************************************
			Dim udtResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

			If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
				Return udtResult
			End If

			'****************************************************
			'Copie des fichiers source dans le répertoire de travail
			'****************************************************
			'Création des objets FileInfos et FolderInfos permettant la copie de fichiers 
			myFolderInfos = New FolderInfos
			' The copy reads from the source path and writes into the working folder that PreInit
			' just emptied.
			myFolderInfos.SourceFolder = Paths.SourceFilePath
			myFolderInfos.DestinationFolder = Paths.WorkingFolder

			' Both file names come from the unit's resources. The destination key reappears as the
			' index into Paths when the database is opened here and later checked in PreTest and
			' closed in TestComplete, so the resource key and those lookups must stay in step.
			myFileInfos1 = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
			' Only one file entry is queued, so exactly one file is copied. Opening the database
			' right after the copy means Access works on the working copy, never on the source
			' file.
			myFolderInfos.FileInfosList.Add(myFileInfos1)

			'Copie des fichiers 
			FileSystem.FileCopy(myFolderInfos, False)

			'****************************************************
			'ouverture de la base de données
			'****************************************************
			Call My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

			'****************************************************
			'adaptation realisée durant l'Init
			'****************************************************
               Call My.Component.Init.FinalTasks()

		Catch exp As WindowsApplicationException

			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw

		Catch ex As Exception

			Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)

			exp.ErrorNumber = enuExceptionNumber.AU1x6609_Init_Error
			Trace.TraceError("Error : " + exp.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw exp

		Finally

			' Runs after the early return, after either catch and after normal completion, so the
			' temporary copy descriptors never outlive the call.
			myFileInfos1 = Nothing
			myFolderInfos = Nothing

		End Try

		'fin du traçage
		Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

		' Reached only after the copy, the open and the final tasks all completed without an
		' exception.
		Return MyBase.Init

	End Function

#End Region

#Region " InitComplete : "

	''' <summary>
	''' After the common tasks, selects the graded query in Access and records the clients table's
	''' field names. It then opens the query in Design view for editing and runs the final tasks. A
	''' non-Ok result from either the common tasks or the final tasks stops the phase.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		'****************************************************
		'Début du traçage
		'****************************************************
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

		Try

			' Reused for both checked calls. The steps between them return nothing that is
			' checked.
			Dim udtResult As AssignedUnit.ReadyState

			'****************************************************
			'traitement commun d'initialisation
               'voir component.InitComplete>CommonTasks
			'****************************************************
               udtResult = My.Component.InitComplete.CommonTasks()
               ' A refusal here skips the selection, the field capture and the opening of the
               ' query, so initFieldTable keeps its earlier value.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
				Return udtResult
			End If

			'****************************************************
			'sélection de l'objet dans la base de données
			'****************************************************
               My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)

			'****************************************************
			'On récupère les champs de la table TBCLIENTS
			'****************************************************
               initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

			'****************************************************
			'Ouverture de la requête
			'****************************************************
               My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

			'****************************************************
			'dernière initialisation et préparation des données pour cette AU
			'****************************************************
               udtResult = My.Component.InitComplete.FinalTasks()
               ' Unlike PreInit's final tasks, this result is checked and can stop the phase after
               ' the query is already open in Design view.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
				Return udtResult
			End If

		Catch exp As WindowsApplicationException

			' Same rethrow rule as in PreInit: no second wrapping, trace closed first.
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw

		Catch ex As Exception

			' Wrapped with the InitComplete number, although the message text is the same one Init
			' uses. The number is what tells the two phases apart.
			Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)

			exp.ErrorNumber = enuExceptionNumber.AU1x6609_InitComplete_Error
			Trace.TraceError("Error : " + exp.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw exp

		End Try

		'fin du traçage
		Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

		' Reached only after both checked calls returned Ok and no step threw.
		Return MyBase.InitComplete
	End Function

#End Region

#Region " PreTest : "

	''' <summary>
	''' Runs a fixed sequence of readiness checks and returns the first one that is not Ok. The
	''' sequence covers the common tasks, that the working database is open, that the table and
	''' query exist, that the query is open and active, the Access modes, that the query is a select
	''' query, its source table, and the table's fields. Existence is checked before open and
	''' active, so the first failing check decides which message is shown.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		'****************************************************
		'Début du traçage
		'****************************************************
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

		Try

			Dim udtResult As AssignedUnit.ReadyState

			'****************************************************
			'On teste si la base contient deja un otjet Golden
			'****************************************************
               udtResult = My.Component.PreTest.CommonTasks()
               ' Runs before the application is brought to the front, so a refusal here leaves the
               ' window untouched.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'activation de l'application
			'****************************************************
               My.Component.ApplicationManager.Activate()

			'****************************************************
			'on teste si le database de destination est ouvert
			'****************************************************
               udtResult = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
               ' Receives both the resolved working-database entry and the whole Paths object, so
               ' this check targets the copy made in Init.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'verification de l'existence de l'objet
			'****************************************************
               udtResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
               ' The table is checked before the query, so a missing table is reported even when
               ' the query is missing too.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

               ' Same existence check, now for the graded query.
               udtResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

               ' Opened is checked before activated, so a closed query is reported as not opened
               ' instead of as not activated.
               udtResult = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

               ' The query must be the active object, as well as open, before grading can start.
               udtResult = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'Base access ni en mode plein ecran ni en mode  MODAL
			'****************************************************
               udtResult = My.Component.PreTest.IsInEditMode(False)
               ' The False argument is passed straight to IsInEditMode. Any non-Ok answer stops
               ' PreTest before the mode checks on the table and the query.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

               ' The mode is checked for the table first and then for the query, each with its own
               ' Access object type.
               udtResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

               ' Same mode check for the query. The first of the two that fails is the one
               ' reported.
               udtResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'     Verification si la requete est un requete selection
			'****************************************************
               udtResult = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
               ' dbQSelect is the DAO code for a select query, so an action query such as an
               ' update or make-table query stops here.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'     Vérification si la requete possède la bonne source
			'****************************************************
               udtResult = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
               ' Compares the query's source against the clients table name from the resources.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'     Vérification si la requete possède les bons champs 
			'****************************************************
               udtResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
               ' Passes the table name with the field list captured in InitComplete. A change to
               ' the table's columns since then is what this check can catch.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

			'****************************************************
			'action(s) terminale(s)
               'voir component.PreTest>FinalTasks
			'****************************************************
               udtResult = My.Component.PreTest.FinalTasks()
               ' Last gate of PreTest. Only when it is Ok does the method fall through to the base
               ' PreTest.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return udtResult
			End If

		Catch exp As WindowsApplicationException

			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw

		Catch ex As Exception

			Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)

			exp.ErrorNumber = enuExceptionNumber.AU1x6609_PreTest_Error
			Trace.TraceError("Error : " + exp.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

			Throw exp

		End Try

		'fin du traçage
		Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

		Return MyBase.PreTest
	End Function

#End Region

#Region " Test : "

	''' <summary>
	''' Replaces result with a fresh Result, then checks the query's SQL one step at a time. Each
	''' failed check writes a message and returns Ok, and Score is set to 100 only on the two
	''' passing paths. A query without GROUP BY is graded on its WHERE condition. A grouped query
	''' must group by the department field and filter it in HAVING.
	''' </summary>
	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

		'****************************************************
		'Initialisation du resultat du test
		'****************************************************
		result = New AssignedUnit.Result()

		'****************************************************
		'début du traçage
		'****************************************************
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

		Try

			' Looked up by name in the current database's QueryDefs. If no query has that name,
			' DAO raises an error, which the generic catch turns into a Test_Error.
			Dim theQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

			'****************************************************
			'Test 1 :
			'Verifier que le nombre de champs obtenu dans la requete est de 2 
			'****************************************************
			Dim fieldList As List(Of String) = myQuery.getFields(theQueryDef)
			'si plus de 2 colonnes ca craint 
			If (fieldList.Count > 2) Then
				' Exactly one or two output fields go on to the next check. Three or more give
				' response A, and zero gives response B. For example, SELECT Dept, Count(CodeCli)
				' AS N lists two fields and continues.
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			ElseIf (fieldList.Count = 0) Then
				' An empty field list shares response B with the later check for the counted
				' field.
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'****************************************************
			'Test 2 :
			'Verifier que le 1er champ de la requete est un count de la table CLIENTS 'tbclient'
			'****************************************************
               If (Not myQuery.formatSQLString(theQueryDef.SQL, True).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & ") as ")) Then
				' Searches the lowercased, formatted SQL for the client-code field name followed
				' by ") as ". With a field named CodeCli, "count(codecli) as n" matches. This
				' check only asks that the field be aggregated and aliased, whatever the function.
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'****************************************************
			'Test 3 :
			'Verifier que le champ CLIENTS.Codecli est un Count 
			'****************************************************
               Dim sqlString As String = myQuery.formatSQLString(theQueryDef.SQL, False)
               ' Checks the form produced with False for "count" followed directly by the field
               ' name and " as ", either bare or prefixed with the table name and a dot. The query
               ' fails only if neither form appears, and then gets response C. The match depends
               ' on how formatSQLString lays out the aggregate.
               If (Not sqlString.ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") And Not sqlString.ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ")) Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'****************************************************
			'Test 5 :
			'Verifier qu'il n'y a PAS le critere db_Departement = "...."
			'****************************************************
               Dim sqlCondition As String = myQuery.getSQLCondition(theQueryDef)
               ' Gives response D if the lowercased WHERE condition contains the department field
               ' followed by "=", or if the raw lowercased SQL contains the department field
               ' followed by ") as ". Raw SQL keeps Access's own spacing, so this second search is
               ' sensitive to it.
               If (sqlCondition.ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower() & "=") Or theQueryDef.SQL.ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower() & ") as ")) Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

               ' A query without GROUP BY is graded entirely inside this branch and never reaches
               ' the GROUP BY and HAVING checks below. It can still end with a score of 100.
               If (myQuery.hasGroup(theQueryDef) = False) Then
                   ' The condition must contain the department field, an equals sign and the
                   ' double-quoted criteria value, either bare in the formatted condition or
                   ' table-qualified in the lowercased raw condition. If neither is found, the
                   ' query gets response F.
                   If (Not myQuery.formatSQLString(sqlCondition, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") And Not sqlCondition.ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """")) Then
                       result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
                   ' Any " or " in the formatted SQL also gives response F. Because this runs
                   ' before the HAVING and AND check, a query with both an OR and a HAVING gets F.
                   If sqlString.ToLower.Contains(" or ") Then
                       result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
                   'si having ou plusieurs critères ca craint 
                   If sqlString.ToLower.Contains(" having ") Or sqlCondition.ToLower.Contains(" and ") Then
                       ' A HAVING clause, or a second criterion joined by AND, gives response G.
                       ' This branch accepts a single equality criterion only.
                       result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
                   ' Passing path for an ungrouped query. It returns here without reaching the
                   ' final trace and return at the end of the method.
                   result.Score = 100
                   result.Message = My.Component.Resources.AuResources.HtmlWellDone
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If


			'****************************************************
			'Test 4 :
			'Verifier que la requete contient un group by sur DEPT 
			'****************************************************
               Dim groupsList As List(Of String) = myQuery.getGroups(theQueryDef)
               ' getGroups must return names in lowercase, because List.Contains compares strings
               ' exactly and case-sensitively. Either the bare department field or "table.field"
               ' is accepted. If neither is present, the query gets response E.
               If (Not groupsList.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) And Not groupsList.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower())) Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'****************************************************
			'Test 6 :
			'Verifier que la requete possede un having 
			'****************************************************
			If (myQuery.hasHaving(theQueryDef) = False) Then
				' A missing HAVING shares response E with a missing GROUP BY, so both show the
				' same message.
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

               '****************************************************
               'On recupere la valeur du having
               '****************************************************
               Dim havingCriteria As String = myQuery.getHavings(theQueryDef, False)

               'si having ou plusieurs critères ca craint 
               If (CStr(havingCriteria).Contains(" or ") Or CStr(havingCriteria).Contains(" and ")) Then
                   ' The text from getHavings is searched without lowercasing. The OR and AND
                   ' checks, and the criteria check below, therefore depend on the casing that
                   ' getHavings returns.
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Like the WHERE check, but on the HAVING text. It needs the department field, an
               ' equals sign and the double-quoted criteria value, bare or table-qualified, and
               ' gives response F otherwise.
               If (Not (havingCriteria).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") And Not (havingCriteria).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """")) Then
                   result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If


               ' Passing path for a grouped query. Control falls through to the final trace with
               ' "Ok" and the Ok return below.
               result.Score = 100
               result.Message = My.Component.Resources.AuResources.HtmlWellDone

           Catch exp As WindowsApplicationException

               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
               Throw

           Catch ex As Exception

               Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)

               exp.ErrorNumber = enuExceptionNumber.AU1x6609_Test_Error
               Trace.TraceError("Error : " + exp.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")

               Throw exp

           End Try

           'fin du traçage
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

           ' The grade lives in result. This Ok only reports that the test ran.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

       End Function

#End Region

#Region " TestComplete : "

       ''' <summary>
       ''' After the common tasks, restores the database parameters while the working copy is still
       ''' open, then closes that copy. It then closes the other open files, restores the user
       ''' parameters, closes every file in the working folders and runs the final tasks. The
       ''' checked steps can stop the sequence partway.
       ''' </summary>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState

           '****************************************************
           'Début du traçage
           '****************************************************
           Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

           Try

               Dim udtResult As AssignedUnit.ReadyState

               '****************************************************
               'traitement commun
               'voir component.TestComplete>CommonTasks
               '****************************************************
               udtResult = My.Component.TestComplete.CommonTasks()
               ' Any state other than Ok ends the phase here. Only None adds the working-folder
               ' cleanup described below, and other states return immediately.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   ' A skipped unit still closes the files left in the working folder. If that
                   ' close fails, its result is returned instead of Ko. Neither database nor
                   ' user parameters are restored on this path.
                   If (udtResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                       Dim udtCloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                       If (udtCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                           Return udtCloseResult
                       End If
                   End If
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                   Return udtResult
               End If

               '****************************************************
               'on restore les parametres d'access de database 
               '****************************************************
               My.Component.TestComplete.RestoreParamDatabase(userParameters)

               '****************************************************
               'on ferme le FIC
               '****************************************************
               My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

               '****************************************************
               'on ferme les fichiers ouverts et localises en dehors du dir travail des pgms
               '****************************************************
               udtResult = My.Component.TestComplete.CloseOtherFiles()
               ' A failure here returns before the user parameters are restored and before the
               ' working-folder files are closed.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                   Return udtResult
               End If

               '****************************************************
               'on restore les parametres utilisateurs 
               '****************************************************
               My.Component.TestComplete.RestoreParamUser(userParameters)

               '****************************************************
               'on ferme tous les fichiers ouverts localises au sein des dir de travail pgms 
               '****************************************************
               udtResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
               ' Final cleanup gate. The last call, finalTasks on the working folder, runs only
               ' when this returns Ok, and its result is not checked.
               If (udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                   Return udtResult
               End If

               '****************************************************
               'action(s) terminale(s)
               '****************************************************
               My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

           Catch exp As WindowsApplicationException

               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
               Throw

           Catch ex As Exception

               Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)

               exp.ErrorNumber = enuExceptionNumber.AU1x6609_TestComplete_Error
               Trace.TraceError("Error : " + exp.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

               Throw exp

           End Try

           'fin du traçage
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

           ' Reached only when every checked cleanup step returned Ok.
           Return MyBase.TestComplete

       End Function

#End Region

#End Region

#Region " Enumérations "

       ''' <summary>
       ''' One code per lifecycle phase. It is set as ErrorNumber only on exceptions wrapped by this
       ''' class, never on a WindowsApplicationException that is rethrown unchanged. The values are
       ''' consecutive, in the same order as the phases.
       ''' </summary>
       Private Enum enuExceptionNumber

           AU1x6609_PreInit_Error = 44507285
           AU1x6609_Init_Error = 44507286
           AU1x6609_InitComplete_Error = 44507287
           AU1x6609_PreTest_Error = 44507288
           AU1x6609_Test_Error = 44507289
           AU1x6609_TestComplete_Error = 44507290

       End Enum

#End Region

   End Class
