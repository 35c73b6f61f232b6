' Runs one Word-based unit through staged setup and teardown. PreInit checks the application,
' empties the first-stage folder and saves the Office defaults. Init copies the source file into
' the working folder, opens it and prepares the views. InitComplete moves to bookmark t01 and
' turns off picture and proofing display. PreTest checks the working document, and TestComplete
' restores the saved parameters and closes files. The userParameters and document fields carry
' state between stages, so PreInit must run before Init and TestComplete, and Init opens the
' document that PreTest checks.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Exceptions.BaseException
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.Diagnostics.Trace
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Common
Imports bs = TelbeFen.Mediaplus.Client.Plugin.Base
Imports MsWord = Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices

Friend Class AU3x8614
	Inherits AssignedUnitModel

	''' <summary>
	''' One error number per stage, set on the wrapping exception so a caller can tell which stage
	''' failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x8614_PreInit_Error = 74521904
		AU3x8614_Init_Error = 74521905
		AU3x8614_InitComplete_Error = 74521906
		AU3x8614_PreTest_Error = 74521907
		AU3x8614_Test_Error = 74521908
		AU3x8614_TestComplete_Error = 74521909
	End Enum

	''' <summary>
	''' Filled by PreInit from the Office defaults, then read by Init to save the working file's
	''' parameters and by TestComplete to restore both; it stays Nothing until PreInit gets that
	''' far.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Set when Init opens the working copy, then handed by PreTest to the document, activity and
	''' bookmark checks.
	''' </summary>
	Private document As MsWord.Document = Nothing

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Wraps pioPaths, which gives the source, working folder and working file locations used by
	''' every stage.
	''' </summary>
	Protected Property Paths() As Paths
		Get
			Return pioPaths
		End Get
		Set(value As Paths)
			pioPaths = value
		End Set
	End Property

	Public Overrides Function PreInit() As ReadyState
		DebutTrace(Me.GetType.ToString, "PreInit")

		Try

			' When the application is not valid, its ReadyState is returned as it is, so the
			' folder is not emptied and no parameters are saved.
			Dim initReturnValue As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

			If initReturnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreInit")
				Return initReturnValue
			End If

			'REM Vide le répertoire de la première étape
			bs.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

			'REM Gestion du fichier applicatif si celui-ci a été démarré
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName(), Resources, Nothing)

			'REM Sauvegarde des paramétres par défault d'OFFICE
			userParameters = My.Component.PreInit.SaveUserParameters(Resources)

		Catch appException As WindowsApplicationException
			' A WindowsApplicationException already carries its error number, so it is rethrown
			' untouched after the trace is closed; only other exceptions are wrapped below.
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			' The original exception becomes the inner exception and the message names the class,
			' so the cause and the stage are both kept.
			Dim windowsException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			windowsException.ErrorNumber = enuExceptionNumber.AU3x8614_PreInit_Error
			Trace.TraceError("Error : " & windowsException.ToString)
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw windowsException
		End Try
		' Only a run with no early return and no exception reaches the base implementation, whose
		' ReadyState becomes the stage result.
		FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	Public Overrides Function Init() As ReadyState
		DebutTrace(Me.GetType.ToString, "Init")
		Dim fileInfos As bs.Component.FileInfos

		Try

			' One folder pair with a single file entry, so FileCopy copies exactly one file from
			' the source folder to the working folder.
			Dim thisFolderInfos As New bs.Component.FolderInfos With { _
				 .SourceFolder = Paths.SourceFilePath(),
				 .DestinationFolder = Paths.WorkingFolder(Resources)
			 }
			' The resource key File_DestinationName_1 also names the file opened below and the
			' working file looked up in PreTest, so the copied file and the opened file are the
			' same.
			fileInfos = New bs.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			thisFolderInfos.FileInfosList.Add(fileInfos)
			bs.Component.FileSystem.FileCopy(thisFolderInfos)

			' The copy runs first, so Word opens the copy in the working folder and not the source
			' file.
			document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			'REM Active le document de travail
			document.Activate()

			'REM Gestion des différentes vues
			My.Component.Init.ManageInitialView(Paths)

			'REM Sauvegarde des paramétres du fichier de travail
			My.Component.Init.SaveParamDocument(userParameters)

			'REM Ajustement de la prez et sauvegarde de certains paramétres
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch appException As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim windowsException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			windowsException.ErrorNumber = enuExceptionNumber.AU3x8614_Init_Error
			Trace.TraceError("Error : " & windowsException.ToString)
			FinTrace(Me.GetType.ToString, "Init")
			Throw windowsException
		Finally
			' Runs on success and on failure alike, after the catch blocks have rethrown.
			fileInfos = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	Public Overrides Function InitComplete() As ReadyState
		Dim tls As New Tools.Common
		DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			'REM Se positionne sur le Début du Titre du premier Chapitre
			tls.PageScroll(3)
			' PreTest later checks that t01 is present and unique.
			My.Component.ApplicationManager.Application.Selection.GoTo(What:=MsWord.WdGoToItem.wdGoToBookmark, Name:="t01")

			With My.Component.ApplicationManager.Application.ActiveWindow
				.SmallScroll(Up:=3)
			End With

			'REM Desactivation de l'affichage des images
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False


			'REM Desactivation de la correction de l'orthographe
			My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False

			'REM Desactivation de la correction syntaxique et grammaticale
			My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

		Catch appException As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim windowsException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & "" & Me.GetType.ToString, ex)
			windowsException.ErrorNumber = enuExceptionNumber.AU3x8614_InitComplete_Error
			Trace.TraceError("Error : " & windowsException.ToString)
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw windowsException
		End Try
		FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	Public Overrides Function PreTest() As ReadyState
		DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			' Each check returns a ReadyState, and the first one that is not Ok is returned at
			' once. For example, if the document is not active, ViewIncorrect and BookmarkExists
			' are never called.
			Dim returnValue As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)

			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return returnValue
			End If

			' Brings the application forward before the document, view and bookmark checks run on
			' it.
			My.Component.ApplicationManager.Activate()

			'REM permet de récupérer le document de travail et le charge
			returnValue = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return returnValue
			End If

			REM Le document de travail est-il actif ?
			returnValue = My.Component.PreTest.IsDocumentActive(Resources, document)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return returnValue
			End If

			REM La vue normale du document de travail est-elle active ?
			returnValue = My.Component.PreTest.ViewIncorrect(Resources)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return returnValue
			End If

			REM les signets t01 et e01 sont-ils bien présents et uniques dans le document de travail
			returnValue = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "t01"})
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return returnValue
			End If
		Catch appException As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim windowsException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			windowsException.ErrorNumber = enuExceptionNumber.AU3x8614_PreTest_Error
			Trace.TraceError("Error : " & windowsException.ToString)
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw windowsException
		End Try
		FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	Public Overrides Function TestComplete() As ReadyState
		DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			' A result that is not Ok ends the stage. When it is None, files left open in the
			' working and first-stage folders are closed first. If that close fails, its result is
			' returned in place of the original one.
			Dim returnValue As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				If returnValue.ReadyState = EnuReadyState.None Then
					Dim closeReturnValue As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
					If closeReturnValue.ReadyState <> EnuReadyState.Ok Then
						FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeReturnValue
					End If
				End If
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnValue
			End If

			' The working file's parameters are restored while it is still open, before
			' CloseWorkingFile closes it; the Office defaults are restored only after the other
			' files are closed.
			My.Component.TestComplete.RestoreParamDocument(userParameters)

			'REM Ferme le document de travail
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			'REM Ferme les fichiers ouverts différents du fichier de travail
			returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnValue
			End If

			'REM Restaure les paramétres par défaut d'OFFICE
			My.Component.TestComplete.RestoreUserParameters(userParameters)

			'REM Ferme les fichiers de l'application préalablement ouverts dans les répertoires de travail
			returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
			' Any failure from here on stops the teardown, so FinalTasks runs only after every
			' close has succeeded.
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnValue
			End If

			' FinalTasks is the last teardown step, and a result from it that is not Ok is
			' returned in place of the base result.
			returnValue = My.Component.TestComplete.FinalTasks(Resources)
			If returnValue.ReadyState <> EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return returnValue
			End If

		Catch appException As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim windowsException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			windowsException.ErrorNumber = enuExceptionNumber.AU3x8614_TestComplete_Error
			Trace.TraceError("Error : " & windowsException.ToString)
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw windowsException
		End Try
		FinTrace(Me.GetType.ToString, "TestComplete")
		' Reached only when every close and restore step returned Ok.
		Return MyBase.TestComplete
	End Function

End Class
