' Runs one Word-based unit through its lifecycle phases. PreInit checks the application, empties
' the working folder and keeps the user parameters. Init copies a source file into the working
' folder, opens the copy in Word and applies settings. InitComplete scrolls and moves the
' selection to bookmark t01. PreTest checks the application, document, view and bookmarks.
' TestComplete restores the parameters and closes files. The phases share the oUserParameters and
' document fields, so PreInit must run before Init and Init before PreTest, while every phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with its own error
' number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Friend Class AU3x8805
	Inherits AssignedUnitModel

#Region "Declarations"

	''' <summary>
	''' emptyGuid is never assigned, so this returns the default value of the structure.
	''' </summary>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Dim emptyGuid As System.Guid
			Return emptyGuid
		End Get
	End Property

	''' <summary>
	'''     Pour accéder à l'arborescence de l'unit
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Protected Property Paths() As Paths
		Get
			' CType converts whatever pioPaths holds to Paths, so Init, PreTest and TestComplete
			' depend on a Paths object having been stored there.
			Return CType(pioPaths, Paths)
		End Get
		Set(value As Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Filled by PreInit and later read by Init and TestComplete; it stays Nothing if PreInit
	''' returns before the save step.
	''' </summary>
	Private oUserParameters As UserParameters
	''' <summary>
	''' Nothing until Init opens the working copy; PreTest passes it to GetDocument and
	''' IsDocumentActive.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing

	''' <summary>
	''' Each phase's general catch block tags its wrapped exception with one of these numbers, so a
	''' logged error shows which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8805_PreInit_Error = 74522041
		AU3x8805_Init_Error = 74522042
		AU3x8805_InitComplete_Error = 74522043
		AU3x8805_PreTest_Error = 74522044
		AU3x8805_Test_Error = 74522045
		AU3x8805_TestComplete_Error = 74522046
	End Enum

#End Region

#Region "Implémentation de Cycl3"

	''' <summary>Phase de pré - initialisation</summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Const ROUTINE_NAME As String = "PreInit"
		TraceHelp.DebutTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Try

			Dim oReturnStateMachine As New AssignedUnit.ReadyState
			' Initialised before IsValidApplication and every later step, so that path resolution
			' through Resources is ready when they need it.
			RelativeToAbsolutPath.Initialize(Resources)

			oReturnStateMachine = My.Component.PreInit.IsValidApplication(Resources)
			' A non-Ok state is returned as is, skipping the folder cleanup and the parameter
			' save.
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If

			' Vide le dossier de travail
			FileSystem.EmptyTheFolder(Paths(Resources, False))

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

			' Stocke en mémoire courante les paramètres utilisateur et les réinitialise à la config par défaut
			oUserParameters = My.Component.PreInit.SaveUserParameters(Resources)

		Catch wae As WindowsApplicationException

			' Already a WindowsApplicationException, so it is rethrown untouched to keep its own
			' error number.
			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw

		Catch ex As Exception
			Dim nouvelleErr As WindowsApplicationException

			nouvelleErr = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			nouvelleErr.ErrorNumber = enuExceptionNumber.AU3x8805_PreInit_Error
			' Trace au niveau serveur
			System.Diagnostics.Trace.TraceError("Error : " & nouvelleErr.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw nouvelleErr

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)

		' On success the caller gets the base class result, not the state from IsValidApplication.
		Return MyBase.PreInit
	End Function

	''' <summary>Phase d'initialisation</summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Const ROUTINE_NAME As String = "Init"
		TraceHelp.DebutTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Dim oFileInfos As FileInfos

		Try
			' One copy job: File_SourceName_1 is copied from the source folder into the working
			' folder under the name File_DestinationName_1.
			Dim oFolderInfos As New FolderInfos With {
			   .SourceFolder = Paths.SourceFilePath,
			   .DestinationFolder = Paths.WorkingFolder(Resources)
			}
			oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFolderInfos.FileInfosList.Add(oFileInfos)
			FileSystem.FileCopy(oFolderInfos)

			' Opens the copy in the working folder, so the file in the source folder is never
			' edited.
			document = My.Component.ApplicationManager.Application.Documents.Open(
				Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			' The three calls below take no document argument, so the copy is activated first to
			' make it the active document when they run.
			document.Activate()
			My.Component.Init.ManageInitialView(Paths)
			My.Component.Init.SaveParamDocument(oUserParameters)
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch wae As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw

		Catch ex As Exception
			Dim nouvelleErr As WindowsApplicationException

			nouvelleErr = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			nouvelleErr.ErrorNumber = enuExceptionNumber.AU3x8805_Init_Error
			System.Diagnostics.Trace.TraceError("Error : " & nouvelleErr.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw nouvelleErr

		Finally
			' Runs on success and on failure alike.
			oFileInfos = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Return MyBase.Init
	End Function

	''' <summary>Phase de fin d'initialisation</summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Dim oCommon As New Tools.Common

		Const ROUTINE_NAME As String = "InitComplete"
		TraceHelp.DebutTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Try
			' Scrolls before jumping to t01. GoTo finds the bookmark by name, so if t01 is
			' missing, Word's error reaches the general catch and gets InitComplete_Error.
			oCommon.PageScroll(3)
			My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "t01")

		Catch wae As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw
		Catch ex As Exception
			' The message repeats the Init wording, but the error number identifies this phase.
			Dim nouvelleErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			nouvelleErr.ErrorNumber = enuExceptionNumber.AU3x8805_InitComplete_Error
			System.Diagnostics.Trace.TraceError("Error : " & nouvelleErr.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw nouvelleErr
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
		Return MyBase.InitComplete
	End Function

	''' <summary>Phase de pré - testcomplete</summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Const ROUTINE_NAME As String = "PreTest"

		TraceHelp.DebutTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Try
			Dim oReturnStateMachine As AssignedUnit.ReadyState

			' Checks run in a fixed order and the first non-Ok state is returned at once. For
			' example, if ViewIncorrect fails, BookmarkExists is never called.
			oReturnStateMachine = My.Component.PreTest.CommonTasks(Resources, False)
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If

			My.Component.ApplicationManager.Activate()

			' Gets both the stored document and the working file path, so the check can compare
			' the open document with the expected copy.
			oReturnStateMachine = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If

			oReturnStateMachine = My.Component.PreTest.IsDocumentActive(Resources, document)
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If

			oReturnStateMachine = My.Component.PreTest.ViewIncorrect(Resources)
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If

			' All three bookmarks must exist; t01 is also the GoTo target in InitComplete.
			oReturnStateMachine = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01", "t01")
			If oReturnStateMachine.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnStateMachine
			End If
		Catch wae As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw

		Catch ex As Exception
			Dim nouvelleErr As WindowsApplicationException

			nouvelleErr = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			nouvelleErr.ErrorNumber = enuExceptionNumber.AU3x8805_PreTest_Error
			' Trace au niveau serveur
			System.Diagnostics.Trace.TraceError("Error : " & nouvelleErr.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw nouvelleErr

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
		' When every check passes, the base class result is returned.
		Return MyBase.PreTest()

	End Function

	''' <summary>Phase de fin de test</summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Const ROUTINE_NAME As String = "TestComplete"
		TraceHelp.DebutTrace(Me.GetType.ToString(), ROUTINE_NAME)

		Try
			Dim oReturnState As AssignedUnit.ReadyState

			oReturnState = My.Component.TestComplete.CommonTasks(Resources, False)
			If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Only a None state triggers an early cleanup of open files in the working and
				' source folders. For example, None with a cleanup that returns Ok still returns
				' None, a failed cleanup returns its own state, and any other non-Ok state returns
				' with no cleanup.
				If oReturnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
					If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
						Return result
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnState
			End If
			' Document parameters are restored while the working file is still open, before
			' CloseWorkingFile closes it.
			My.Component.TestComplete.RestoreParamDocument(oUserParameters)

			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' If this fails, RestoreUserParameters and the later steps are skipped, so the user
			' parameters are not put back.
			oReturnState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnState
			End If

			' Restores the application-level parameters saved in PreInit, after the document-level
			' restore and the file closing.
			My.Component.TestComplete.RestoreUserParameters(oUserParameters)

			' Same folder cleanup as the None branch, now run on the normal path before
			' FinalTasks.
			oReturnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
			If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnState
			End If

			oReturnState = My.Component.TestComplete.FinalTasks(Resources)
			If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
				Return oReturnState
			End If

		Catch wae As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw

		Catch ex As Exception
			Dim nouvelleErr As WindowsApplicationException

			nouvelleErr = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			nouvelleErr.ErrorNumber = enuExceptionNumber.AU3x8805_TestComplete_Error
			System.Diagnostics.Trace.TraceError("Error : " & nouvelleErr.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
			Throw nouvelleErr

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), ROUTINE_NAME)
		' Reached only when every step returned Ok.
		Return MyBase.TestComplete
	End Function

#End Region

#Region "Methods"

#End Region

End Class
