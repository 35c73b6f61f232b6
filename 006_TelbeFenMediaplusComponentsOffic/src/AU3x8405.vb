Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' One step of a Word 2016 exercise, driven through PreInit, Init, InitComplete, PreTest and
''' TestComplete. Each phase passes a WindowsApplicationException through unchanged. Any other
''' exception is wrapped in one that carries this phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU3x8405
	Inherits AssignedUnitModel

	''' <summary>
	''' Exite number constant
	''' </summary>
	''' <remarks>each constant must begin at 74521600 with an increment of 1</remarks>
	Private Enum enuExceptionNumber
		''' <summary>
		''' We have encountered an error during the pre-initialization phase
		''' </summary>
		AU3x8405_PreInit_Error = 74521626
		''' <summary>
		''' We have encountered an error during the initialization phase
		''' </summary>
		AU3x8405_Init_Error = 74521627
		''' <summary>
		''' We have encountered an error during the initialization complete phase
		''' </summary>
		AU3x8405_InitComplete_Error = 74521628
		''' <summary>
		''' We have encountered an error during the pre-test phase
		''' </summary>
		AU3x8405_PreTest_Error = 74521629
		''' <summary>
		''' We have encountered an error during the test phase
		''' </summary>
		AU3x8405_Test_Error = 74521630
		''' <summary>
		''' We have encountered an error during the test complete phase
		''' </summary>
		AU3x8405_TestComplete_Error = 74521631
	End Enum

	''' <summary>
	''' Filled in PreInit, then saved against the document in Init and restored in TestComplete.
	''' If PreInit has not completed, it is still Nothing when those steps run.
	''' </summary>
	Private userParameters As V2016.Word.AssignedUnits.Tools.UserParameters
	''' <summary>
	''' Set when Init opens the working copy. PreTest checks it is the active document and holds
	''' bookmark e01.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing

	Public Sub New()
		MyBase.New()
	End Sub

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths with the Word 2016 type, but the value is kept in the base field
	''' pioPaths. Reads and writes through either name see the same object.
	''' </summary>
	Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
		Get
			Return MyBase.pioPaths
		End Get
		Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' AssignedUnit pre initialization
	''' </summary>
	''' <returns>ReadyState.Ready, en cas de succès ou ReadyState.NotReady, en cas d'échec</returns>
	''' <remarks>
	''' Cette fonction permet d'effectuer des vérifications avant l'exécution du component Initialize.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Dim _ReadyState As AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
		Try
			' Check application requirement
			_ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
			' Any state other than READY returns at once. The process folder is then not
			' emptied, user parameters are not saved, and the base PreInit is not called.
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return _ReadyState
			End If

			' delete all files from jalralor process folder
			PluginComponent.FileSystem.EmptyTheFolder(Me.Paths(MyBase.Resources, False))

			' get main parameters
			My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Nothing)

			' save user parameters
			userParameters = My.Component.PreInit.SaveUserParameters(MyBase.Resources)

		Catch jalralorException As WindowsApplicationException
			' Every exit path closes the trace opened by DebutTrace, so the trace begin and
			' end calls stay paired even when an exception leaves the method.
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch ex As Exception
			' Exceptions that are not already WindowsApplicationException are wrapped. The
			' original is kept as the inner exception and the phase number is set for the
			' caller.
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8405_PreInit_Error
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw jalralorEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

		' Reached only when every check passed. The base result becomes this method's return
		' value.
		PreInit = MyBase.PreInit()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' AssignedUnit initialization
	''' </summary>
	''' <returns>ReadyState.Ready, en cas de succès ou ReadyState.NotReady, en cas d'échec</returns>
	''' <remarks>
	''' Cette fonction permet d'initialiser les variables ou constantes utilisées ultérieurement dans les composants ou le component Test.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function Init() As AssignedUnit.ReadyState
		' Declared outside the Try so the Finally block can clear it on every path.
		Dim oFileInfos As PluginComponent.FileInfos

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		' Initialize the variables used
		Try
			' copy file from link to working folder
			Dim folderInfos As New PluginComponent.FolderInfos()
			' The practice file is copied from the source folder into the working folder. Word
			' then opens the copy, not the source.
			folderInfos.SourceFolder = Me.Paths.SourceFilePath
			folderInfos.DestinationFolder = Me.Paths.WorkingFolder(MyBase.Resources)

			' The key File_DestinationName_1 names the copied file here, the file opened below
			' and the file checked in PreTest. All three must resolve to the same name.
			oFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folderInfos.FileInfosList.Add(oFileInfos)

			PluginComponent.FileSystem.FileCopy(folderInfos)

			' open working file
			document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(MyBase.Resources, Resources.GetStringValue("File_DestinationName_1")))
			' The view and save steps that follow are not given the document. Activating it
			' first makes it the document Word has active while they run.
			document.Activate()

			' initialize view
			My.Component.Init.ManageInitialView(Me.Paths)

			'' save de l'état du document
			My.Component.Init.SaveParamDocument(userParameters)

			' final tasks
			My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths)

		Catch jalralorException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8405_Init_Error
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw jalralorEx
		Finally
			' Runs on success and on failure alike.
			oFileInfos = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Init = MyBase.Init()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' AssignedUnit pre initialization complete 
	''' </summary>
	''' <returns>ReadyState.Ready, en cas de succès ou ReadyState.NotReady, en cas d'échec</returns>
	''' <remarks>
	''' Cette fonction permet d'effectuer des traitements complémentaires à la fin de la phase d'initialisation, avant que l'élement ne se mette en attente.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try
		Catch jalralorException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8405_InitComplete_Error
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw jalralorEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		InitComplete = MyBase.InitComplete()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' AssignedUnit pre test
	''' </summary>
	''' <returns>ReadyState.Ready, en cas de succès ou ReadyState.NotReady, en cas d'échec</returns>
	''' <remarks>
	''' Cette fonction permet d'effectuer des traitements préliminaires à l'exécution d'un composant de Test.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim _ReadyState As AssignedUnit.ReadyState
		' The practice document must contain a bookmark named e01, or PreTest stops with the
		' state BookmarkExists returns.
		Dim bookmarks As String() = New String() {"e01"}

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		' Preconditions before the test
		Try
			' do the common checks to test
			_ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources, False)
			' The checks run in a fixed order. The first state other than READY is returned,
			' later checks are skipped, and the base PreTest is not called.
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return _ReadyState
			End If

			' activate current Word document
			My.Component.ApplicationManager.Activate()

			' Ouvre l'application si elle était fermée
			_ReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return _ReadyState
			End If

			' check if current document is the processed one
			_ReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return _ReadyState
			End If

			_ReadyState = My.Component.PreTest.ViewIncorrect(Resources)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return _ReadyState
			End If

			' Runs only after the document is confirmed active and the view check passed.
			_ReadyState = My.Component.PreTest.BookmarkExists(Resources, document, bookmarks)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return _ReadyState
			End If

		Catch jalralorException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8405_PreTest_Error
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw jalralorEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		PreTest = MyBase.PreTest()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' AssignedUnit test complete
	''' </summary>
	''' <returns>ReadyState.Ready, en cas de succès ou ReadyState.NotReady, en cas d'échec</returns>
	''' <remarks>
	''' Cette fonction permet d'effectuer des traitements complémentaires suite à l'exécution d'un composant de Test.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Dim _ReadyState As AssignedUnit.ReadyState
		' Kept apart from _ReadyState so a failed close can be returned instead of the
		' original state.
		Dim _CloseReadyState As AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try
			' generic checks tests complete
			_ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources, False)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' On CLOSEALL_DOCUMENT, files in the working and process folders are closed
				' before returning. If closing fails, its state is returned; otherwise the
				' original state is. Parameters are not restored on this path.
				If _ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					_CloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)
					If _CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return _CloseReadyState
					End If
				End If
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return _ReadyState
			End If

			' restore document parameters
			My.Component.TestComplete.RestoreParamDocument(userParameters)

			' close working file
			My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

			' fermeture des autres fichiers de l'application
			_ReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
			' A failure here returns before user parameters are restored and before the
			' jalralor folders are closed.
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return _ReadyState
			End If

			' restore user parameters
			My.Component.TestComplete.RestoreUserParameters(userParameters)


			' close all files from jalralor tasks folders
			_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)
			' Runs after user parameters are restored, so a failure here still leaves the
			' user's settings restored.
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return _ReadyState
			End If

			' do final tasks
			_ReadyState = My.Component.TestComplete.FinalTasks(Resources)
			If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return _ReadyState
			End If

		Catch jalralorException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8405_TestComplete_Error
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw jalralorEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		' Reached only after every close and final task returned READY.
		TestComplete = MyBase.TestComplete()
	End Function

End Class
