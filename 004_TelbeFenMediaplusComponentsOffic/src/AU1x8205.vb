Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Imports CommonExceptions = TelbeFen.Common.Exceptions

Friend Class AU1x8205
	Inherits AssignedUnitModel



#Region " Instanciations "


	''' <summary>
	''' Filled by the save calls in PreInit and read by the restore calls in TestComplete. It
	''' must be the same instance across phases.
	''' </summary>
	Private userParams As UserParameters = New UserParameters
	Private commonTools As Tools.Common = New Tools.Common
	Private dialogBoxTool As DialogBox = New DialogBox
	''' <summary>
	''' Filled in InitComplete and read in PreTest, so this instance must survive between the
	''' two phases.
	''' </summary>
	Private initFieldTable As MyListOfString = New MyListOfString
#End Region
#Region " Properties "

	''' <summary>
	''' Gets a unique identifier for this Assigned Unit.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Gets or sets the path of the assigned unit.
	''' </summary>
	''' <value>The path of the assigned unit.</value>
	''' <remarks></remarks>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' CType throws if PIOPaths holds an object of another type.
			Return CType(PIOPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			PIOPaths = value
		End Set
	End Property

#End Region

#Region " PreInit "
	''' <summary>
	''' Preinitializes the Assigned Unit.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		' The order matters: the environment and product checks come first, then the working
		' folder is emptied so Init copies into a clean folder. Registry and application
		' settings are saved before FinalTasks changes them, so TestComplete can restore them.
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try

			Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

			' Active component environment
			state = My.Component.PreInit.initAU(Resources)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return state
			End If

			' Checks if the correct MediaPlus product is installed and initializes required paths
			state = My.Component.PreInit.IsValidApplication()
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return state
			End If
			'if the working folder exists, empty it
			commonTools.emptyTheFolder(Paths.WorkingFolder)

			' Save registry settings
			My.Component.PreInit.SaveRegistryValues(userParams)

			' Performs parameter and resources validation and suppress disabled skin
			My.Component.PreInit.CommonTasks()

			' Save application settings
			My.Component.PreInit.SaveParamUser(userParams)

			' Suppression des boites de dialogues et affichage de l'application
			My.Component.PreInit.FinalTasks(userParams)

		Catch ex As CommonExceptions.WindowsApplicationException
			' Exceptions already of the framework type are rethrown unchanged so they are not
			' wrapped twice. Any other exception is wrapped with this phase's error number.
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch ex As System.Exception
			Dim wex As New CommonExceptions.WindowsApplicationException( _
			 "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
			' The same number appears in enuExceptionNumber. The literal is used here, so
			' change both together.
			wex.ErrorNumber = 74685338
			Trace.TraceError("Error : " & wex.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw wex
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Reached only when every step above returned Ok.
		Return MyBase.PreInit()
	End Function
#End Region

#Region " Init "
	''' <summary>
	''' Initializes the Assigned Unit.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim copyFile As Client.Plugin.Base.Component.FileInfos
		TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		Try

			Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

			' Initialize framework (resources, traces, skin)
			state = My.Component.Init.CommonTasks(My.Component.Resources.AUResources)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
				Return state
			End If

			' Initialisation
			Dim copyFolder As New Client.Plugin.Base.Component.FolderInfos
			copyFolder.SourceFolder = Paths().SourceFilePath
			copyFolder.DestinationFolder = Paths.WorkingFolder

			copyFile = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AUResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AUResources.GetStringValue("File_DestinationName_1"))
			copyFolder.FileInfosList.Add(copyFile)

			' Copies the exercise file into the working folder. This class opens only the
			' copy, and it is opened next in shared mode (Exclusive False), which the
			' database-open check in PreTest relies on.
			Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolder, False)
			'<JalralorMark017>

			' Open the Access database
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

			' Restore the application
			My.Component.Init.FinalTasks()
		Catch ex As CommonExceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch ex As System.Exception
			Dim wex As New CommonExceptions.WindowsApplicationException( _
			 "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			wex.ErrorNumber = 74685339
			Trace.TraceError("Error : " & wex.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw wex
		Finally
			copyFile = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function
#End Region

#Region " InitComplete "
	''' <summary>
	''' Initializes the component after the application initialization.
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try

			Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

			' Application specific initialization and more tasks
			state = My.Component.InitComplete.CommonTasks()
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return state
			End If

			'error on the common.getFields
			'(all tests fail then and the "Commun tab" is not available on a working copy)

			'Kind of bad but works to force use to open the table (if 1...)
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), True)
			' Captures the table's field names as installed, before the user edits anything.
			' The table is selected first so that getFields does not fail. PreTest compares
			' the live fields against this list.
			initFieldTable = commonTools.getFields(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)

			'open a table in his original sontext for security (hidden attribute...)
			My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)


			' Opens the application's main view and more tasks
			state = My.Component.InitComplete.FinalTasks()
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return state
			End If

		Catch ex As CommonExceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As System.Exception
			Dim wex As New CommonExceptions.WindowsApplicationException( _
			 "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			wex.ErrorNumber = 74685340
			Trace.TraceError("Error : " & wex.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw wex
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function
#End Region

#Region " PreTest "
	''' <summary>
	''' Pretests the assigned unit.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		' The checks run in a fixed order, and the first state that is not Ok is returned
		' without running the rest.
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		Try

			Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

			' Performs common pretest tasks such as resources init and image tool trace
			state = My.Component.PreTest.CommonTasks
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'go to the main window of MP
			'Test if MS_Access is in waste-basket
			'<JalralorMark080>
			My.Component.ApplicationManager.Activate()

			'Test if Access Database is already open
			' This test will fail if the database was opened with the Exclusive-Mode option but this should always be opened with the Shared-Mode option
			state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'test if the commandes table exist
			state = My.Component.PreTest.isObjectExist(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'test if the commandes table is closed
			state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'test if the commandes table has been open for modification
			state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'test if the access DB is in edit mode
			state = My.Component.PreTest.IsInEditMode(False)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			'test if the dynaset isn't open
			state = My.Component.PreTest.IsValidMode(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			' Fails the pretest when the table's fields no longer match the list captured in
			' InitComplete. If InitComplete stopped before capturing, the list is the empty
			' one created with the class.
			state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name"), initFieldTable)

			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If

			' Realizes application-specific pretest tasks
			state = My.Component.PreTest.FinalTasks()
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return state
			End If
		Catch ex As CommonExceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch ex As System.Exception
			Dim wex As New CommonExceptions.WindowsApplicationException( _
			  "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
			wex.ErrorNumber = 74685341
			Trace.TraceError("Error : " & wex.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw wex
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function
#End Region

#Region " Test "
	''' <summary>
	''' Tests the Assigned Unit.
	''' </summary>
	''' <param name="result">The test output.</param>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim dateField As Microsoft.Office.Interop.Access.Dao.Field
		Dim curCulture As MyCultureInfo
		Dim found As Boolean = False
		Dim propIndex As Integer
		Dim value As String = String.Empty
		Dim tmpVal As String = String.Empty

		' The result is replaced before the Try, so the caller gets a fresh object even when
		' grading throws.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
		Try

			'access the Field property in DAO library
			dateField = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AUResources.GetStringValue("var_tableCommandes_Name")).Fields(My.Component.Resources.AUResources.GetStringValue("var_FieldDateCom_Name"))
			'Test if the field datatype is a "DateTime"
			If dateField.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
				' Reached when the field's DAO type is not 8 (dbDate). A wrong answer still
				' returns Ok. Only the Score assignment at the end gives 100, so every early
				' return leaves Score unset.
				result.Message = My.Component.Resources.AUResources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'look for the property "InputMask" (sort of propertyMask in the database field) in the properties collection of the Field object in DAO
			For i As Integer = 0 To dateField.Properties.Count - 1
				' Names are compared in lower case, so the match ignores case. The first
				' matching index is kept.
				If dateField.Properties(i).Name.ToLower = My.Component.Resources.AUResources.GetStringValue("var_InputMask_Name").ToLower Then
					propIndex = i
					found = True
					Exit For
				End If
			Next

			'Test if the field inputMask property exist
			If found = False Then
				' A field whose input mask was never set does not list the property in its DAO
				' Properties collection, so the missing property is graded as a wrong answer,
				' not raised as an error.
				result.Message = My.Component.Resources.AUResources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'set an fixe 'Var_Language_Code'
			'check if the default input maks exist for the local pc's
			'-if the input mask for the user locale-day is the fix day
			If commonTools.getUserLocaleLCID <> CInt(My.Component.Resources.AUResources.GetBaseStringValue("Var_Language_Code")) Then
				curCulture = New MyCultureInfo(commonTools.getUserLocaleLCID)
			Else
				curCulture = New MyCultureInfo(CInt(My.Component.Resources.AUResources.GetBaseStringValue("Var_Language_Code")))
			End If
			'Test if the input mask for the locale date
			'Remplace the separator (sep) by the culture date separator '/'
			value = dateField.Properties(propIndex).Value.ToString.Replace(commonTools.safeSubstring(dateField.Properties(propIndex).Value.ToString, 2, 1), System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
			Dim tmpVal2 As String
			' String.Replace swaps every occurrence of the one-character piece taken at 5, not
			' only that position. If the piece is a mask placeholder such as 9 or 0, those
			' change too. For example, with the piece "/" and the separator ".", "99/99/0000"
			' becomes "99.99.0000".
			tmpVal2 = value.Replace(commonTools.safeSubstring(dateField.Properties(propIndex).Value.ToString, 5, 1), System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)

			tmpVal = dateField.Properties(propIndex).Value.ToString.Replace(commonTools.safeSubstring(dateField.Properties(propIndex).Value.ToString, 4, 1), System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
			' The replacement separator comes from the thread's CurrentCulture, not from
			' curCulture, so the two can disagree when the thread culture differs from the
			' user locale.
			tmpVal = tmpVal.Replace(commonTools.safeSubstring(dateField.Properties(propIndex).Value.ToString, 7, 1), System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
			'seems long, and maybe the protection is weeker, but we test both characters at a postion and change them at the same time
			If tmpVal2 <> curCulture.GetLocaleMask() And tmpVal <> curCulture.GetLocaleMask() Then
				result.Message = My.Component.Resources.AUResources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			result.Score = 100
			result.Message = My.Component.Resources.AUResources.HtmlWellDone

		Catch ex As CommonExceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch ex As System.Exception
			Dim wex As New CommonExceptions.WindowsApplicationException( _
			   "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
			wex.ErrorNumber = 74685342
			Trace.TraceError("Error : " & wex.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw wex
		Finally
			' Runs on every exit, including the early returns.
			curCulture = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function
#End Region

#Region " TestComplete "
	''' <summary>
	''' Realizes cleanup operations.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
           Try

               Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

               ' Performs application and Access specific cleanup tasks
               state = My.Component.TestComplete.CommonTasks()
               If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' Only a NotOk state triggers closing the working-folder files. If that close
                   ' fails, its state is returned in place of the original one. Other non-Ok
                   ' states are returned as they are.
                   If state.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                       If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                           Return closeState
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                   Return state
               End If

               ' Database parameters are restored and the working file is closed before other
               ' files are closed and the folder is cleaned.
               My.Component.TestComplete.RestoreParamDatabase(userParams)
               My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

               ' Close any other open file
               state = My.Component.TestComplete.CloseOtherFiles()
               If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                   Return state
               End If

               ' Restore initial registry settings
               My.Component.TestComplete.RestoreParamUser(userParams)

               ' Close all files in the Jalralor folders
               state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
               If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                   Return state
               End If

               My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

           Catch ex As CommonExceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Throw
           Catch ex As System.Exception
               Dim wex As New CommonExceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
               wex.ErrorNumber = 74685343
               Trace.TraceError("Error : " & wex.ToString())
               TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Throw wex
           End Try

           TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
           Return MyBase.TestComplete()

	End Function
#End Region

#Region "Raise Exceptions Numbers"
	''' <summary>
	''' Each value is repeated as a literal in the matching Catch block, and this enum is not
	''' referenced by those blocks.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		AU1x8205_preinit_error = 74685338
		AU1x8205_init_error = 74685339
		AU1x8205_initcomplete_error = 74685340
		AU1x8205_pretest_error = 74685341
		AU1x8205_test_error = 74685342
		AU1x8205_testcomplete_error = 74685343
	End Enum
#End Region


End Class
