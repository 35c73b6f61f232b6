' Runs one graded Access exercise through the phase methods PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, and the fields carry state from one phase to the next. PreInit clears the
' working folder and records the user's registry and user parameters. Init copies the exercise
' database into the working folder and opens the copy in Access. InitComplete opens the main form
' and snapshots its controls, the controls of its two subforms, the field names of three tables
' and the SQL of one query; PreTest then checks the live database against those snapshots. Test
' grades the first record of two tables against expected values held in the resources, and
' TestComplete restores the saved parameters, closes the files and drops the control snapshots.
' Every phase returns a non-Ok ReadyState as soon as a step reports one, rethrows
' WindowsApplicationException unchanged, and wraps any other exception with that phase's error
' number.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Each overridden phase ends by returning the base class result, but only after its own steps have
''' all reported Ok.
''' </summary>
Friend Class AU1x6307
	Inherits AssignedUnitModel

#Region "Declaration"
	''' <summary>
	''' The same instance is filled in PreInit by SaveRegistryValues and SaveParamUser, and read
	''' back in TestComplete by RestoreParamDatabase and RestoreParamUser. A new instance between
	''' those phases would restore nothing that was saved.
	''' </summary>
	Dim userParameters As New UserParameters
	''' <summary>
	''' Shared helper used by PreInit to empty the working folder and by InitComplete to read the
	''' field names of the tables.
	''' </summary>
	Dim common As New Tools.Common
	Dim dialogbox As New DialogBox
	''' <summary>
	''' Control snapshots of the main form and its two subforms. InitComplete fills them and PreTest
	''' passes them to ControlFormOK, so PreTest depends on InitComplete having run since the last
	''' TestComplete cleared them.
	''' </summary>
	Dim initControlForm As New List(Of String())
	Dim initControlSubForm1 As New List(Of String())
	Dim initControlSubForm2 As New List(Of String())
	''' <summary>
	''' Field names of the orders, customers and order lines tables, captured in InitComplete and
	''' compared by FieldTableOK in PreTest.
	''' </summary>
	Dim initFieldTableCommandes As New MyListOfString
	Dim initFieldTableClients As New MyListOfString
	Dim initFieldTableLignesCommandes As New MyListOfString
	''' <summary>
	''' SQL text of the customer addresses query as it stood right after InitComplete; PreTest hands
	''' it to SQLQueryOK for comparison.
	''' </summary>
	Dim SqlInitString As String

	''' <summary>
	''' One error number per phase, placed on the WindowsApplicationException that wraps an
	''' unexpected exception so the caller can tell which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU1x6307_PreInit_Error = 44507047
		AU1x6307_Init_Error = 44507048
		AU1x6307_InitComplete_Error = 44507049
		AU1x6307_PreTest_Error = 44507050
		AU1x6307_Test_Error = 44507051
		AU1x6307_TestComplete_Error = 44507052
	End Enum

	Public Overrides ReadOnly Property Guid As System.Guid
		Get

		End Get
	End Property


	''' <summary>
	''' Reads and writes pioPaths. Every phase resolves the working folder, the source path and the
	''' working file through this property, including the indexer form
	''' Paths("File_DestinationName_1").
	''' </summary>
	Protected Property Paths As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(value As Component.Paths)
			pioPaths = value
		End Set
	End Property



	''' <summary>
	''' Steps run in a fixed order: set up the resources, check the Access version, empty the
	''' working folder, save the registry values, apply CommonTasks, save the user parameters, then
	''' run FinalTasks. The registry values are saved before CommonTasks sets them, so TestComplete
	''' can put back what the user had.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


		' The two checks that can fail softly come before any step that touches the folder or the
		' registry, so a rejected start leaves nothing to undo.
		Try

			'Initialisation de la classe
			Dim lriResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
			' A non-Ok result from initAU is handed back to the caller unchanged, and the trace is
			' closed first so every DebutTrace is matched by a FinTrace.
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return lriResult
			End If

			'Vérification de la version d'Access
			lriResult = My.Component.PreInit.IsValidApplication

			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return lriResult
			End If

			'Vérifie le dossier Jalralor au cas où un reste d'un entrainement précédent y serait resté
			common.emptyTheFolder(Paths.WorkingFolder)

			'Récupération de valeurs des clés de registres
			My.Component.PreInit.SaveRegistryValues(userParameters)

			'Définir les valeurs des clés de registres
			My.Component.PreInit.CommonTasks()

			'Sauvegarder les paramètres utilisateur
			My.Component.PreInit.SaveParamUser(userParameters)

			'Tâches finale de la préinitialisation
			My.Component.PreInit.FinalTasks(userParameters)

		Catch jalralorEx As WindowsApplicationException
			' An exception that is already a WindowsApplicationException keeps its own error
			' number and stack; only other exceptions get wrapped below.
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			' The original exception becomes the inner exception, so its details stay reachable
			' from the wrapped one.
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_PreInit_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw jalralorEx
		End Try


		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every step above succeeded; the base class then decides the final
		' readiness.
		Return MyBase.PreInit()
	End Function  'PreInit
	'*******************************************************************************************************************
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try

			'Tâches communes d'initialisation
			Dim lriResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return lriResult
			End If

			'Tâches propres à l'AU
			Dim liFolderInfos As New Client.Plugin.Base.Component.FolderInfos
			Dim liFileInfos As New Client.Plugin.Base.Component.FileInfos

			'Créer et remplir la classe
			liFolderInfos.SourceFolder = Paths.SourceFilePath
			liFolderInfos.DestinationFolder = Paths.WorkingFolder
			liFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

			liFolderInfos.FileInfosList.Add(liFileInfos)
			' The copy has to exist before OpenCurrentDatabase below opens it.
			FileSystem.FileCopy(liFolderInfos, False)

			'Ouverture du fichier dans Access
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")


			'Tâches finales d'initialisation
			My.Component.Init.FinalTasks()

		Catch jalralorEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_Init_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw jalralorEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function 'Init
	'*******************************************************************************************************************
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim frm As Microsoft.Office.Interop.Access.Form = Nothing
		Dim acControl As Microsoft.Office.Interop.Access.Control = Nothing
		' Reads the name and type of every control, giving the lists that PreTest later compares.
		Dim myform As New MyForm
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			'Tâches communes de l'InitComplete
			Dim lriResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return lriResult
			End If

			'Ouvrir les objets
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
			My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

			initControlForm = myform.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
			' The subform overload takes the main form, the subform control name and the source
			' form name, reaching the controls of the form shown inside that subform control.
			initControlSubForm1 = myform.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"))
			initControlSubForm2 = myform.GetControlNameType(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"))

			' Each call returns the field names of one table, chosen by paramField.name.
			initFieldTableCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
			initFieldTableClients = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), Tools.Common.paramField.name, True)
			initFieldTableLignesCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), Tools.Common.paramField.name, True)

			'Mémoriser les sql de la requêtes
			SqlInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("Var_QueryAdressesClients")).SQL


			'Tâches finales de l'InitComplete
			lriResult = My.Component.InitComplete.FinalTasks()
			' A non-Ok result from FinalTasks stops the phase before the base InitComplete runs.
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return lriResult
			End If

		Catch jalralorEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_InitComplete_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw jalralorEx
		Finally
			frm = Nothing
			acControl = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function 'InitComplete
	'*******************************************************************************************************************
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			'Tâches communes du PreTest
			Dim lriResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			' Access is brought forward before its state is inspected.
			My.Component.ApplicationManager.Activate()
			lriResult = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Les objets existent
			lriResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AcObjectType.acTable)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If
			lriResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If
			lriResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Formulaire ouvert
			lriResult = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Le formulaire est bien le formulaire actif
			lriResult = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'On est dans une vue normale
			lriResult = My.Component.PreTest.IsInEditMode(True)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'On est dans la vue attendue
			lriResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Objets OK
			lriResult = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"), initControlSubForm1)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"), initControlSubForm2)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Colonnes originales
			lriResult = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm1"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm1"))
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm2"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm2"))
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'champs tables identiques
			lriResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTableCommandes)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), initFieldTableClients)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			lriResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), initFieldTableLignesCommandes)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			' Compares the query's current SQL with SqlInitString.
			lriResult = My.Component.PreTest.SQLQueryOK(My.Component.Resources.AuResources.GetStringValue("Var_QueryAdressesClients"), SqlInitString)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

			'Tâches finale du PreTest
			lriResult = My.Component.PreTest.FinalTasks()
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lriResult
			End If

		Catch jalralorEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_PreTest_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw jalralorEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function 'PreTest
	'*******************************************************************************************************************
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		' The Finally block closes them on every exit.
		Dim rec As Dao.Recordset = Nothing
		Dim recLigneCommande As Dao.Recordset = Nothing
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		Try
			' Both tables are opened as table-type recordsets. For a non-empty table DAO places
			' the current record on the first one, and that is the only record the checks below
			' read.
			rec = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), RecordsetTypeEnum.dbOpenTable)
			recLigneCommande = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), RecordsetTypeEnum.dbOpenTable)

			' An empty table on either side is treated as a wrong answer, not as an error.
			If rec.RecordCount = 0 Or recLigneCommande.RecordCount = 0 Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Builds the key from the counter, so i=3 reads the field named by the
			' "Var_Field3_Name" resource. Fields 1 to 4 belong to the orders table.
			For i = 1 To 4
				' A null is caught here as a wrong answer. Without this check the DirectCast to
				' Date below would throw on DBNull, and the wrong answer would surface as a
				' Test_Error exception.
				If IsDBNull(rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field" & i & "_Name")).Value) Then
					result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next

			' Fields 5 to 7 are named the same way but are read from the order lines table.
			For j = 5 To 7
				If IsDBNull(recLigneCommande.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field" & j & "_Name")).Value) Then
					result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next

			' Or evaluates every operand, so all nine comparisons run and any single mismatch
			' fails the answer. The text comparisons ignore case. The date is compared part by
			' part as unpadded text: for 5 March, Day.ToString() gives "5" and Month.ToString()
			' gives "3", so the resource values must be written "5" and "3", not "05" and "03". A
			' Boolean False gives "False", which lowers to "false" and matches field 4. Field 7
			' must read as "2" in text.
			If rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field1_Name")).Value.ToString.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_NumCom").ToLower() _
			Or DirectCast(rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Day.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateDay") _
			Or DirectCast(rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Month.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateMonth") _
			Or DirectCast(rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field2_Name")).Value, Date).Year.ToString() <> My.Component.Resources.AuResources.GetStringValue("Var_DateYear") _
			Or rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field3_Name")).Value.ToString.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_Field3_Value").ToLower() _
			Or rec.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field4_Name")).Value.ToString.ToLower() <> "false" _
			Or recLigneCommande.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field5_Name")).Value.ToString.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_Field5_Value").ToLower() _
			Or recLigneCommande.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field6_Name")).Value.ToString.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_Field6_Value").ToLower() _
			Or recLigneCommande.Fields(My.Component.Resources.AuResources.GetStringValue("Var_Field7_Name")).Value.ToString.ToLower() <> "2" Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' The only place a score is set.
			result.Score = 100
			result.Message = My.Component.Resources.AuResources.HtmlWellDone
		Catch jalralorEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_Test_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw jalralorEx
		Finally
			' Whichever recordsets managed to open are closed, including when an early return or
			' an exception leaves the Try.
			If rec IsNot Nothing Then rec.Close()
			If recLigneCommande IsNot Nothing Then recLigneCommande.Close()
			rec = Nothing
			recLigneCommande = Nothing
		End Try

		' Marks a graded run that reached the end; the early returns above use "Html_Response_A"
		' as their trace tag.
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function 'Test
	'*******************************************************************************************************************
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			'Tâches communes
			Dim lriResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' A None result from CommonTasks still leads to closing every file in the working
				' folder. If that close fails, its own result is returned; otherwise the original
				' None result goes back to the caller.
				If lriResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then	'CloseAllFilesInJalralorFolders

					Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
					If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeResult
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lriResult
			End If

			' Uses the values saved in PreInit, and runs while the working file is still open.
			My.Component.TestComplete.RestoreParamDatabase(userParameters)

			'On ferme le fichier de travail
			My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

			lriResult = My.Component.TestComplete.CloseOtherFiles()
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lriResult
			End If

			My.Component.TestComplete.RestoreParamUser(userParameters)

			'Vérifie le dossier Jalralor au cas où un reste d'un entrainement précédent y serait resté
			lriResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
			If lriResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lriResult
			End If

			'Tâches finales
			My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

		Catch jalralorEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6307_TestComplete_Error
			Trace.TraceError("Error : " & jalralorEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw jalralorEx
		End Try
		' Released once TestComplete has got through: after an early return the next test still needs them.
		initControlForm = Nothing
		initControlSubForm1 = Nothing
		initControlSubForm2 = Nothing

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function 'TestComplete

#End Region 'Methodes surchargees

End Class
