' Runs one graded exercise in Microsoft Access through the client's fixed lifecycle: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Each phase calls the matching My.Component
' helper group in a set order and stops at the first helper whose ReadyState is not Ok, handing
' that state back to the client. Shared fields carry state between phases. userParameters is saved
' in PreInit and restored in TestComplete. initFieldTable is captured in InitComplete and read by
' PreTest and Test. The workbench is a copy of a source database placed in the working folder, so
' the source file is never opened directly.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

Friend Class AU1x8301
	Inherits AssignedUnitModel

#Region "Constructeurs"
	Public Sub New()
	End Sub

#End Region

#Region "PRIVATE & PUBLIC Variables"
	''' <summary>
	''' Table field names captured in InitComplete; PreTest and Test compare the database against
	''' this list, so it must be filled before either runs.
	''' </summary>
	Private initFieldTable As New MyListOfString
	''' <summary>
	''' Settings saved by PreInit and written back by TestComplete; the same instance must survive
	''' between those phases.
	''' </summary>
	Private userParameters As New UserParameters
	Private common As New Tools.Common
	Private dialogbox As New DialogBox
#End Region

#Region "Variables de la classe "
	''' <summary>
	''' One error number per lifecycle phase, set on the WindowsApplicationException that wraps any
	''' unexpected error so callers can tell which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU1x8301_preinit_error = 74685380
		AU1x8301_init_error = 74685381
		AU1x8301_initcomplete_error = 74685382
		AU1x8301_pretest_error = 74685383
		AU1x8301_test_error = 74685384
		AU1x8301_testcomplete_error = 74685385
	End Enum
#End Region

#Region "Propriétés de la classe "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths with the Access-specific type by casting the shared pioPaths field;
	''' reading it assumes pioPaths already holds that type, otherwise CType throws.
	''' </summary>
	Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
		Get
			Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
		End Get
		Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
			pioPaths = value
		End Set
	End Property
#End Region

#Region "Méthodes Invoquées par le Client"
	''' <summary>
	''' Prepares the machine before anything is copied or opened; each helper's non-Ok state is
	''' returned at once and skips the later steps.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			Dim lenmReadyState As AssignedUnit.ReadyState
			lenmReadyState = My.Component.PreInit.initAU(Resources)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreInit.IsValidApplication
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return lenmReadyState
			End If

			' Clears leftovers from an earlier run, so Init's copy lands in an empty working
			' folder.
			common.emptyTheFolder(Paths.WorkingFolder)

			' Registry values and user parameters are saved before CommonTasks and FinalTasks run,
			' so TestComplete can restore the state as it was at this point.
			My.Component.PreInit.SaveRegistryValues(userParameters)
			My.Component.PreInit.CommonTasks()
			My.Component.PreInit.SaveParamUser(userParameters)

			My.Component.PreInit.FinalTasks(userParameters)
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_preinit_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw waex
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Copies the exercise database from the source path into the working folder, then opens the
	''' copy in Access.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim lFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Try
			Dim lenmReadyState As AssignedUnit.ReadyState
			lenmReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return lenmReadyState
			End If

			Dim lFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
			' The source and destination file names come from the unit's resources; the same
			' destination key is later resolved through Paths to get the full path of the copy.
			lFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
			lFolderInfos.FileInfosList.Add(lFileInfos)
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lFolderInfos, False)

			' Opens the copy with exclusive mode off and an empty password; PreTest and
			' TestComplete find this database through the same Paths key.
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")
			My.Component.Init.FinalTasks()
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_init_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw waex
		Finally
			' Runs on every exit, including the error paths.
			lFileInfos = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Runs after the database is open and records the reference state that the later checks use.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			Dim lenmReadyState As AssignedUnit.ReadyState
			lenmReadyState = My.Component.InitComplete.CommonTasks
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return lenmReadyState
			End If

			' Selects the table named by var_TableSelected in the navigation pane; this key
			' differs from Var_Table, which names the table whose fields are read.
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)

			' Replaces initFieldTable with the names of Var_Table's fields; an empty table gives
			' an empty list, and then the field checks in PreTest and Test pass trivially.
			initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

			lenmReadyState = My.Component.InitComplete.FinalTasks
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return lenmReadyState
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_initcomplete_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw waex
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Checks the user's environment before grading, in this order: Access is brought to the front,
	''' the working database is open, the table exists, no edit is in progress, the table is in a
	''' valid mode, and its fields still match initFieldTable.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			Dim lenmReadyState As AssignedUnit.ReadyState
			lenmReadyState = My.Component.PreTest.CommonTasks()
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			My.Component.ApplicationManager.Activate()

			lenmReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreTest.IsInEditMode(False)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

			lenmReadyState = My.Component.PreTest.FinalTasks
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lenmReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_pretest_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw waex
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	''' <summary>
	''' Grades the form named by Var_Form. The first failed check sets the matching message and
	''' returns an Ok state with Score not set, so a failed check counts as a graded result, not an
	''' error. A score of 100 is given only when all checks pass.
	''' </summary>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		Dim mofrmObject As Microsoft.Office.Interop.Access.Form = Nothing
		Dim mylsFieldList As New MyListOfString
		Dim lenmAcFormCloseMode As Boolean = True

		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try
			' A missing form ends the test with the Html_Response_SRF message before any form is
			' opened.
			If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm) Is Nothing Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' An object state of 0 means the form is not open. The test then opens it itself and
			' clears lenmAcFormCloseMode, so that only forms the test opened get closed again in
			' Finally.
			If CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"))) = 0 Then
				lenmAcFormCloseMode = False
				My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
			End If

			mofrmObject = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

			'la table associée est la bonne ?
			If mofrmObject.RecordSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Table").ToLower Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			'ajoute les champs de la fiche à mylsFieldList
			For i = 0 To My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form")).Controls.Count - 1
				mylsFieldList.Add(CType(My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form")).Controls.Item(i), Microsoft.Office.Interop.Access._Control).Name)
			Next i
			' Each captured field name must appear among the control names, and the first one
			' missing gives Html_Response_C.
			For i = 0 To initFieldTable.Count - 1
				If Not mylsFieldList.Contains(initFieldTable.Item(i)) Then
					result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next i

			' Any default view other than acNormal, for example datasheet view, gives
			' Html_Response_D.
			If mofrmObject.DefaultView <> AcFormView.acNormal Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			result.Score = 100
			result.Message = My.Component.Resources.AuResources.HtmlWellDone
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_test_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw waex
		Finally
			' DoCmd.Close with no arguments closes the active object without saving; this runs
			' only when the test opened the form itself, so a form the user left open stays open.
			If Not lenmAcFormCloseMode Then My.Component.ApplicationManager.Application.DoCmd.Close(, , Microsoft.Office.Interop.Access.AcCloseSave.acSaveNo)
			mofrmObject = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Cleans up after grading by restoring database parameters, closing the working copy and other
	''' files, restoring user parameters, and finally closing anything still open in the working
	''' folder.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			Dim lenmReadyState As AssignedUnit.ReadyState
			lenmReadyState = My.Component.TestComplete.CommonTasks
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' A None state from CommonTasks still triggers the folder cleanup. If that cleanup
				' fails, its state is returned instead of the None state; otherwise the None state
				' is returned.
				If lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim Clotureok As AssignedUnit.ReadyState
					Clotureok = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
					If Not Clotureok.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return Clotureok
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lenmReadyState
			End If

			' The database parameters are restored while the working copy is still open, before
			' CloseWorkingFile runs.
			My.Component.TestComplete.RestoreParamDatabase(userParameters)

			My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

			lenmReadyState = My.Component.TestComplete.CloseOtherFiles
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lenmReadyState
			End If

			' User parameters are restored only after CloseOtherFiles succeeds; an earlier return
			' leaves them as they are.
			My.Component.TestComplete.RestoreParamUser(userParameters)

			lenmReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
			If Not lenmReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lenmReadyState
			End If

			My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			waex.ErrorNumber = enuExceptionNumber.AU1x8301_testcomplete_error
			Trace.TraceError("Error : " & waex.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw waex
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function
#End Region

End Class
