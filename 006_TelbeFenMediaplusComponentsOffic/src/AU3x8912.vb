' Runs one Word exercise through its phases: it checks the application, prepares a working copy of
' a source document, opens it, then restores settings and closes files at the end. PreInit
' captures the user parameters, Init copies the source file into the working folder and opens it,
' InitComplete saves that document and records its write time, and TestComplete restores the
' parameters and closes the files. Init needs PreInit's parameters and InitComplete needs the
' document opened by Init, so the phases must run in that order. In each phase, a
' WindowsApplicationException is rethrown unchanged; any other exception is wrapped with that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.IO

Friend Class AU3x8912
	Inherits AssignedUnitModel


	Public Overrides ReadOnly Property Guid As Guid
		Get
		End Get
	End Property

#Region "Enumérations Privés"

	''' <summary>
	''' Error numbers set on the wrapping exception by the matching phase's catch block, so a logged
	''' failure identifies the phase that raised it.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		AU3x8912_PreInit_Error = 74522289
		AU3x8912_Init_Error = 74522290
		AU3x8912_InitComplete_Error = 74522291
		AU3x8912_PreTest_Error = 74522292
		AU3x8912_Test_Error = 74522293
		AU3x8912_TestComplete_Error = 74522294
		AU3x8912_IsCorrectConvertResult_Error = 74522295
	End Enum
#End Region

#Region "Variables Privés"
	''' <summary>
	''' Filled by PreInit; then passed to SaveParamDocument in Init and to RestoreParamDocument and
	''' RestoreUserParameters in TestComplete. It stays Nothing if PreInit fails before the save.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Opened by Init and used directly by InitComplete, so calling InitComplete without a
	''' successful Init throws, and that error is reported as AU3x8912_InitComplete_Error.
	''' </summary>
	Private document As Microsoft.Office.Interop.Word.Document = Nothing
	''' <summary>
	''' Last-write time of the working file, read on disk right after the save done in InitComplete.
	''' </summary>
	Private fileProgramSaveDate As Date
#End Region

#Region "Constructeur"
	Public Sub New()

	End Sub
#End Region

#Region "Propriétés Protéger"

	''' <summary>
	''' Typed view over the base field pioPaths; CType throws InvalidCastException if that field
	''' holds another kind of object.
	''' </summary>
	Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
		Get
			Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
		End Get
		Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
			pioPaths = value
		End Set
	End Property
#End Region

#Region "Fonctions Protégées"

#Region "Méthodes Partagé"


#End Region


#End Region
#Region "Propriétés Publics"
#End Region

#Region "Fonctions Publics"

#Region "Méthodes Non Partagé"

	''' <summary>
	''' A non-Ok result from IsValidApplication is returned at once, skipping the folder cleanup,
	''' the parameter save and MyBase.PreInit.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Try
			Dim intResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return intResult
			End If

			' Empties the folder given by the Paths indexer with False; TestComplete passes that
			' same folder to CloseAllFilesInJalralorFolders.
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
			' Captured before the markup-warning option is changed below.
			userParameters = My.Component.PreInit.SaveUserParameters(Resources)
			' With this option off, Word does not prompt about tracked changes or comments when
			' InitComplete saves the document.
			If My.Component.ApplicationManager.Application.Options.WarnBeforeSavingPrintingSendingMarkup Then
				My.Component.ApplicationManager.Application.Options.WarnBeforeSavingPrintingSendingMarkup = False
			End If
		Catch Excp As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch Excp As Exception
			' Any other failure is wrapped so callers get one exception type, with the inner
			' exception kept for diagnosis.
			Dim MyExcpError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Excp)
			MyExcpError.ErrorNumber = enuExceptionNumber.AU3x8912_PreInit_Error
			Trace.TraceError("Error : " & MyExcpError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw MyExcpError
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
		Return MyBase.PreInit()
	End Function

	Public Overrides Function Init() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
		' Declared outside Try so the Finally block can clear it on every path.
		Dim aFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Try
			Dim aFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			aFolderInfos.SourceFolder = Paths.SourceFilePath
			aFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

			' One copy entry: the file named by File_SourceName_1 in the source folder goes to
			' File_DestinationName_1 in the working folder.
			aFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

			aFolderInfos.FileInfosList.Add(aFileInfos)

			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(aFolderInfos)
			' Opens the copy rather than the source, so edits never touch the original file.
			document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			document.Activate()
			My.Component.Init.ManageInitialView(Paths)
			My.Component.Init.SaveParamDocument(userParameters)
			My.Component.Init.FinalTasks(Resources, Paths)
		Catch Excp As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch Excp As Exception
			Dim MyExcpError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Excp)
			MyExcpError.ErrorNumber = enuExceptionNumber.AU3x8912_Init_Error
			Trace.TraceError("Error : " & MyExcpError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw MyExcpError
		Finally
			aFileInfos = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try


			' Adding a paragraph marks the document as modified so Save writes it to disk. Undo
			' then removes the paragraph from the open document, while the saved file keeps it.
			document.Paragraphs(document.Paragraphs.Count).Range.InsertParagraphAfter()
			document.Save()
			document.Undo()
			' The path is passed through formatLocalSkyDrivePath and encodePath before it is read,
			' so the timestamp is taken from the local file on disk.
			fileProgramSaveDate = File.GetLastWriteTime(Paths.encodePath(Paths.formatLocalSkyDrivePath(document.FullName, Resources, "")))
			Dim fInfo As New FileInfo(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_2")))

			'Suppression du fichier 2 s'il est trouvé
			If (fInfo.Exists = True) Then
				' A failed delete, for example on a locked file, is ignored so it does not fail
				' the phase.
				Try
					fInfo.Delete()
				Catch ex As Exception

				End Try

			End If
		Catch Excp As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch Excp As Exception
			Dim MyExcpError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Excp)
			MyExcpError.ErrorNumber = enuExceptionNumber.AU3x8912_InitComplete_Error
			Trace.TraceError("Error : " & MyExcpError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw MyExcpError
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try

			' The False argument is passed to CommonTasks as is; a non-Ok result ends the phase
			' before the application is activated.
			Dim intResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return intResult
			End If
			My.Component.ApplicationManager.Activate()
		Catch Excp As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch Excp As Exception
			Dim MyExcpError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Excp)
			MyExcpError.ErrorNumber = enuExceptionNumber.AU3x8912_PreTest_Error
			Trace.TraceError("Error : " & MyExcpError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw MyExcpError
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Non-Ok results end the phase early and skip MyBase.TestComplete. Later steps each return
	''' their own non-Ok result, which leaves any remaining restore and close steps undone.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

		Try
			Dim intResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' With a None result the working folders are still cleaned up. A non-Ok cleanup
				' result takes priority; if cleanup gives Ok, the original None is returned.
				If intResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim IntResultConversion As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
					If IntResultConversion.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return IntResultConversion
					End If
				End If

				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return intResult
			End If

			' Document-level settings are restored while the working file is still open, before
			' CloseWorkingFile closes it.
			My.Component.TestComplete.RestoreParamDocument(userParameters)

			My.Component.TestComplete.CloseWorkingFile(Resources, 2)
			'Ferme tous les fichiers avec le même nom qu'ailleurs
			My.Component.TestComplete.CloseAllFilesWithName(Resources.GetStringValue("File_DestinationName_1"))

			'Ferme le fichier de base si ouvert
			intResult = My.Component.TestComplete.CloseOtherFiles(Resources)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return intResult
			End If

			' General user parameters are restored only after the working, same-name and other
			' files have closed successfully.
			My.Component.TestComplete.RestoreUserParameters(userParameters)

			' The same cleanup as the None branch above, run here on the normal path.
			intResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return intResult
			End If

			intResult = My.Component.TestComplete.FinalTasks(Resources)
			If intResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return intResult
			End If
		Catch Excp As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch Excp As Exception
			Dim MyExcpError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Excp)
			MyExcpError.ErrorNumber = enuExceptionNumber.AU3x8912_TestComplete_Error
			Trace.TraceError("Error : " & MyExcpError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw MyExcpError
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		' Reached only when every step above returned Ok.
		Return MyBase.TestComplete()
	End Function

#End Region


#End Region


End Class
