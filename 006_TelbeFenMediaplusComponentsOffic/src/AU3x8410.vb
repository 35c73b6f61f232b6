' Drives one Word-based assigned unit through the PreInit, Init, InitComplete, PreTest and
' TestComplete phases, each overriding the base model and returning the base result when nothing
' fails. PreInit validates the application, clears the source folder and recent-file registry
' entries, ends any running Word instance and keeps the user's Word parameters in a field. Init
' copies the input file into the working and source folders and opens a blank document, and
' TestComplete later restores those parameters and closes the files. The userParameters field ties
' PreInit to Init and TestComplete, so PreInit must run first. Every phase traces entry and exit,
' rethrows WindowsApplicationException unchanged and wraps any other exception with that phase's
' error number.
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Friend Class AU3x8410
	Inherits AssignedUnitModel

#Region "Enumerations"

	''' <summary>
	''' Error numbers set on wrapped exceptions, one per phase, so a caller can tell from
	''' ErrorNumber alone which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber

		AU3x8410_PreInit_Error = 74521657
		AU3x8410_Init_Error = 74521658
		AU3x8410_InitComplete_Error = 74521659
		AU3x8410_PreTest_Error = 74521660
		AU3x8410_Test_Error = 74521661
		AU3x8410_TestComplete_Error = 74521662

	End Enum
#End Region

#Region "interface AssignedUnit"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid()
		End Get
	End Property

#End Region

#Region "Paths"
	''' <summary>
	''' Shadows the base Paths to expose the inherited pioPaths field typed as Component.Paths; the
	''' getter casts on each read, so pioPaths must hold a Component.Paths or Nothing.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(Me.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
		End Set
	End Property
#End Region


#Region "interface AssignedUnit"

#Region "PreInit(1)"

#Region "Member"

	''' <summary>
	''' Filled by PreInit from SaveUserParameters, then passed to SaveParamDocument in Init and to
	''' both restore calls in TestComplete; it stays Nothing until PreInit gets that far.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Set in Init to the blank document it adds and activates.
	''' </summary>
	Private document As Document = Nothing
	''' <summary>
	''' Created with the instance and used only by PreInit to clear recent files, folders and
	''' templates.
	''' </summary>
	Private registry As New Tools.Registry()

#End Region

	Public Overrides Function PreInit() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

		Dim objtemReadyState As ReadyState

		Try

			objtemReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' A non-Ok validation state is returned as is, so the folder cleanup, the Word
			' shutdown, the parameter capture and the base call are all skipped.
			If objtemReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return objtemReadyState
			End If

			'	Fichers importés puis enregistré sous Jalralor
			FileSystem.EmptyTheFolder(Paths.SourceFolder(Me.Resources, False))

			' File_DestinationName_1 is also the destination name Init uses for its second copy,
			' so the recent-file and recent-template entries cleared here match the file Init is
			' about to create.
			Me.registry.CleanRecentFiles(Me.Resources.GetStringValue("File_DestinationName_1"))
			Me.registry.CleanRecentFolders(Me.Resources.GetBaseStringValue("Templates_Folder"))
			Me.registry.CleanRecentTemplates(Me.Resources.GetStringValue("File_DestinationName_1"))

			' Terminer une occurence éventuelle de l'application Word
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Nothing)

			'access aux paramètres du de l'applicaiton word
			Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

		Catch exWindowsApplication As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch ex As Exception
			' Only exceptions that are not already WindowsApplicationException get wrapped,
			' keeping the inner exception and taking the PreInit error number.
			Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8410_PreInit_Error
			Trace.TraceError("Error : " & exWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw exWindowsApplicationException
		End Try

		' Reached only when validation is Ok and every cleanup step finished without throwing.
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

		' Retourne la valeur Ready au Self_Test
		Return MyBase.PreInit()

	End Function

#End Region

#Region "Init(2)"

	Public Overrides Function Init() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

		Dim fis_File_Save As FileInfos

		Try

			'Copie du fichier d'entrée dans le dossier de travail nommé en 01_01.doc dans Jalralor_Attente
			Dim fci_WorkingFile As FolderInfos

			' This first copy adds no FileInfos entry, unlike the second copy below.
			fci_WorkingFile = New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath,
			                                        .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}

			FileSystem.FileCopy(fci_WorkingFile)


			'Copie du fichier 01_01Jalralor.doc dans Jalralor_Enregistrer sous Jalralor_....
			Dim fci_Files_Save As FolderInfos

			fci_Files_Save = New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath,
			                                       .DestinationFolder = Me.Paths.SourceFolder(Me.Resources, False)}


			' Pairs the File_SourceName_1 resource with File_DestinationName_1, so the second copy
			' of the same source path lands in the source folder under the destination name.
			fis_File_Save = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))


			fci_Files_Save.FileInfosList.Add(fis_File_Save)

			FileSystem.FileCopy(fci_Files_Save)

			' Intialiser le mode d'affichage de Word.
			My.Component.Init.ManageInitialView(Me.Paths)

			' Nouveau document pour assurer que le menu classeur soit activé.
			Me.document = My.Component.ApplicationManager.Application.Documents.Add()
			' Activate runs before SaveParamDocument and FinalTasks, so those later Init steps run
			' with the new blank document active.
			Me.document.Activate()

			'sauvegarder les paramètre d'office
			My.Component.Init.SaveParamDocument(Me.userParameters)

			'Farie les derniers tache su module init
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

		Catch exWindowsApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8410_Init_Error
			Trace.TraceError("Error : " & exWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw exWindowsApplicationException
		Finally
			fis_File_Save = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

		Return MyBase.Init()

	End Function

#End Region

#Region "InitComplete(3)"

	''' <summary>
	''' Does no work beyond tracing; its result is the base class result unless tracing throws, in
	''' which case the error is wrapped with the InitComplete number.
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

		Try

		Catch exWindowsApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8410_InitComplete_Error
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw exWindowsApplicationException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		Return MyBase.InitComplete()

	End Function
#End Region

#Region "PreTest(4)"

	Public Overrides Function PreTest() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

		Dim objReadyState As ReadyState

		Try

			' A non-Ok state from the common checks is returned at once, so Word is not activated
			' and the base PreTest is not called.
			objReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return objReadyState
			End If

			' Activer l'applicaiton word
			My.Component.ApplicationManager.Activate()

		Catch exWindowsApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8410_PreTest_Error
			Trace.TraceError("Error : " & exWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw exWindowsApplicationException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

		Return MyBase.PreTest()

	End Function
#End Region

#Region "TestComplete(8)"


	Public Overrides Function TestComplete() As ReadyState

		Dim objReadyState As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

		Try

			objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Only a None state leads to closing the files in the working and source folders.
				' For example, None followed by a successful close returns None, while a failed
				' close returns the close state instead; any other non-Ok state returns with
				' nothing closed.
				If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then

					'Fermer tous les fichiers classeur i 01 01.doc dans le dossier de travail et trouvé dans le
					' dossiers de travail "Jalralor_Attente et dans Jalralor_Enregistrer sous Jalralor
					Dim objCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
					    Me.Paths.WorkingFolder(Me.Resources),
					    Me.Paths.SourceFolder(Me.Resources, False),
					    Me.Resources)

					If objCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return objCloseReadyState
					End If

				End If

				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return objReadyState

			End If

			'* restaurer les paramètres d'OFFICE sauvegardés
			My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

			'* Fermer le fichier ressource
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'* Fermer tous les documents nouveau avec ajout de voyant dans le dossier flux de publicités
			My.Component.TestComplete.CloseNewFiles()

			' From here each non-Ok state returns at once, so a failure in CloseOtherFiles skips
			' restoring user parameters, the folder close and the final tasks.
			objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return objReadyState
			End If

			' version revue 
			My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
			' The same folder close as the None path, run here on the Ok path after the user
			' parameters are restored, so both paths close the working and source folder files.
			objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
			    Me.Paths.WorkingFolder(Me.Resources),
			    Me.Paths.SourceFolder(Me.Resources, False),
			    Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return objReadyState
			End If


			' Message final pour le biologiste.
			objReadyState = My.Component.TestComplete.FinalTasks(Resources)
			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return objReadyState
			End If

		Catch exWindowsApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8410_TestComplete_Error
			Trace.TraceError("Error : " & exWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw exWindowsApplicationException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

		' The base result is reached only when the common tasks, CloseOtherFiles, the folder close
		' and FinalTasks all returned Ok.
		Return MyBase.TestComplete()

	End Function

#End Region

#End Region

End Class
