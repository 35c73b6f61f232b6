' Implements one Word exercise in the assigned-unit lifecycle. The exercise checks that the
' learner inserted a single PAGEREF field to the Yeats bookmark, without the \p switch, at a set
' place in the text. The phases depend on each other's state, so they must run in this order:
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit saves userParameters, which
' Init and TestComplete use again. Init opens the working copy into the document field, which
' InitComplete, PreTest and Test read. InitComplete stores the paragraph count in documentManager,
' which PreTest checks.
Imports InteropWord = Microsoft.Office.Interop.Word
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

''' <summary>
''' Every phase override closes its trace on each exit path. It rethrows a
''' WindowsApplicationException unchanged, and wraps any other exception in one that carries the
''' phase's own enuExceptionNumber.
''' </summary>
Friend Class AU3x6809
	Inherits AssignedUnitModel

	''' <summary>
	''' Filled only by PreInit. It stays Nothing if PreInit returns early or throws, and Init and
	''' TestComplete then receive Nothing.
	''' </summary>
	Private userParameters As AssignedUnits.Tools.UserParameters
	''' <summary>
	''' Set by Init and cleared in Test's Finally block, so it holds the open working document only
	''' between those two phases.
	''' </summary>
	Private document As InteropWord.Document = Nothing
	' déclaration de la classe UserParameters

	Dim documentManager As New DocumentManager()
	''' <summary>
	''' The member names are used through ToString as Word bookmark names, so renaming a member
	''' changes which bookmark is searched for, checked and compared in Test.
	''' </summary>
	Private Enum bookmarkNames
		MacNeice
		OBrien
		Yeats
	End Enum

#Region " Gestion des erreurs "

	' Codes only used to retranslate an exception in order to have more information about the error
	Private Enum enuExceptionNumber As Integer
		AU3x6809_PreInit_Error = 22382120
		AU3x6809_Init_Error = 22382121
		AU3x6809_InitComplete_Error = 22382122
		AU3x6809_PreTest_Error = 22382123
		AU3x6809_Test_Error = 22382124
		AU3x6809_TestComplete_Error = 22382125
		AU3x6809_PlaceOk_Error = 22382126

	End Enum

#End Region


	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	' Déclaration de la propriété backoffice Paths
	Protected Property Paths() As Component.Paths
		Get
			' CType throws InvalidCastException if the stored value is not a Component.Paths; a
			' stored Nothing comes back as Nothing.
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#Region " Protected methods"

	''' <summary>
	''' Returns the application-validation state as is when it is not Ok, before any folder is
	''' emptied or parameter saved. On success the result comes from MyBase.PreInit, not from
	''' rsReturn.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Dim rsReturn As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		' A WindowsApplicationException raised by the common tasks keeps its own error number.
		' Only other exceptions get AU3x6809_PreInit_Error.
		Try

			' Verification que l'application est installée, et qu'elle correspond à une version acceptée de l'AssignedUnit
			rsReturn = My.Component.PreInit.IsValidApplication(Resources)

			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return rsReturn
			End If

			' Ajout des taches courantes de fin de la phase pré initialisation.
			'Attention : ter exclure de cette méthode, les tâches qui lance Word. "PrepareCommonComponents"
			PluginComponent.FileSystem.EmptyTheFolder(Paths(Resources)) '1) vider les dossiers jalralor\user, processeni et workingeni
			' The folders are emptied first, so the common tasks (the process kill and the copy,
			' per the trailing note) start from empty working folders.
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing) ' 2) tuerprocess et copier AU-Jalralor
			' This snapshot is the only source of userParameters. Init and TestComplete both read
			' it, so this call must stay in PreInit.
			userParameters = My.Component.PreInit.SaveUserParameters(Resources) ' 3) sauvegarde des paramètres utilisateurs

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_PreInit_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw except

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Copies the exercise source file into the working folder under the destination name from
	''' resources. It then opens that copy, not the source, so the learner's edits touch only the
	''' working file.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim pfFolderInfos As PluginComponent.FolderInfos
		Dim pfFileInfos As PluginComponent.FileInfos

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try
			Try
				'Créer le jeu de copie des fichiers
				pfFolderInfos = New PluginComponent.FolderInfos
				pfFolderInfos.SourceFolder = Paths.SourceFilePath
				pfFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
				' The same "File_DestinationName_1" resource names the copy here and is used again
				' to build the path opened below and the path PreTest passes to GetDocument. All
				' three must agree.
				pfFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
				pfFolderInfos.FileInfosList.Add(pfFileInfos)
				PluginComponent.FileSystem.FileCopy(pfFolderInfos)

				''Ouvrir le fichier CO-Jalralor.doc
				document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
				' The document opened just above is kept in the field that InitComplete, PreTest,
				' Test and PlaceOk all read.
				document.Activate()
				My.Component.Init.ManageInitialView(Paths)
				My.Component.Init.SaveParamDocument(userParameters)
				My.Component.Init.FinalTasks(Resources, Paths)

			Catch ex As WindowsApplicationException

				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Throw

			Catch e As Exception
				Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
				except.ErrorNumber = enuExceptionNumber.AU3x6809_Init_Error
				Trace.TraceError("Error : " & except.ToString())
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Throw except

			End Try
		Finally
			' These lines only release the local references. They run whether or not the copy or
			' the open failed.
			pfFolderInfos = Nothing
			pfFileInfos = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	''' <summary>
	''' Records the starting paragraph count and places the cursor at the start of the line holding
	''' the MacNeice bookmark. Because it reads document, Init must have run first.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Dim cTraitement As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			' This count is taken before the learner edits anything. documentManager is later
			' passed to IsNumberparagraphOK in PreTest.
			documentManager.ParagraphsCount = document.Paragraphs.Count
			cTraitement.PageScroll(1)
			My.Component.ApplicationManager.Application.Selection.GoTo(What:=InteropWord.WdGoToItem.wdGoToBookmark, Name:=bookmarkNames.MacNeice.ToString)
			' GoTo selects the bookmark. HomeKey with wdLine then moves the insertion point to the
			' start of that line.
			My.Component.ApplicationManager.Application.Selection.HomeKey(Unit:=InteropWord.WdUnits.wdLine)

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_InitComplete_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw except
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete

	End Function

	''' <summary>
	''' Runs a chain of readiness checks and returns the first state that is not Ok, unchanged. The
	''' later checks all depend on GetDocument having passed.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim rsReturn As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			' Ajout des taches courantes de fin de la phase pré test.
			' Activate(active les taches courantes ), GetDocument, IsDocumentActive, viewIncorrect
			' Fonctions perso, préfixer avec My.component.pretest
			rsReturn = My.Component.PreTest.CommonTasks(Resources)

			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If

			My.Component.ApplicationManager.Activate()

			' Gets the working document by the same path Init built, before the checks below read
			' document.
			rsReturn = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If

			rsReturn = My.Component.PreTest.IsDocumentActive(Resources, document)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If

			rsReturn = My.Component.PreTest.ViewIncorrect(Resources)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If


			' All three bookmark names are passed together, so the exercise text is expected to
			' carry MacNeice, OBrien and Yeats.
			rsReturn = My.Component.PreTest.BookmarkExists(Resources, document,
															  New String() {bookmarkNames.MacNeice.ToString, bookmarkNames.OBrien.ToString, bookmarkNames.Yeats.ToString})

			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If

			' Uses the paragraph count that InitComplete stored in documentManager.
			rsReturn = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rsReturn
			End If

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_PreTest_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw except

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest 'MyBase.PreTest appelle les méthodes communes. Si on utilise pas cette possibilité, supprimer la ligne.

	End Function

	''' <summary>
	''' Scores the learner's single field. Every failed check sets score 0 with its own message and
	''' still returns an Ok state, so a wrong answer is not an error. Score 100 is given only when
	''' all checks pass.
	''' </summary>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		Dim cTraitement As New Tools.Common
		Dim sTexteChamp As String = String.Empty

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		' Instanciation du résultat.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

		Try
			'Vérifier si il n'y a pas de champ.
			If document.Fields.Count = 0 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			If document.Fields.Count > 1 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_E")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'Vérifier le type du champ.
			If document.Fields(1).Type <> InteropWord.WdFieldType.wdFieldPageRef Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

			Else
				' All spaces are removed from the field code. For example, " PAGEREF Yeats \h "
				' becomes "PAGEREFYeats\h", so the bookmark name starts right after the seven
				' letters of PAGEREF.
				sTexteChamp = document.Fields(1).Code.Text.Replace(Convert.ToChar(32), String.Empty)

				Dim isOk As Boolean = True

				'Vérifier que le field contient le signet que l'apprenant a coupé.
				If cTraitement.safeSubstring(sTexteChamp, 7, bookmarkNames.Yeats.ToString.Length).ToUpper <> bookmarkNames.Yeats.ToString.ToUpper Then
					isOk = False

					'Le field ne doit pas comporter le commutateur \p.
				ElseIf sTexteChamp.Contains("\p") Then
					isOk = False

				End If

				'Test.
				If isOk = False Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


				End If
				'VERIFIER OU SE TROUVE LE CHAMP:
				If PlaceOk(document) = False Then
					'Si le test échoue.
					result.Score = 0
					' The placement check is reached only when the field count, type, bookmark and
					' switch checks have all passed.
					result.Message = Resources.GetStringValue("Html_Response_D")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If

			End If

			' Reached only when no check above has returned.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_Test_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw except
		Finally
			' Finally runs on every exit, the early Returns included. After Test, document is
			' Nothing until it is set again.
			document = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' Runs the cleanup in a fixed order: the common tasks, then restoring the document settings,
	''' closing the working and other files, restoring the user parameters, emptying the folders and
	''' the final tasks. Any non-Ok step stops the sequence, and the later steps, including
	''' RestoreUserParameters, are then skipped.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Dim rsReturn As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			rsReturn = My.Component.TestComplete.CommonTasks(Resources)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' On NotReady the Jalralor folders are still emptied of open files. If that also
				' fails, its state is returned in place of the common-task state.
				If rsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim cls = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
					If cls.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return cls
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return rsReturn
			End If

			' Both restore calls use the userParameters snapshot taken in PreInit.
			My.Component.TestComplete.RestoreParamDocument(userParameters)
			My.Component.TestComplete.CloseWorkingFile(Resources)
			rsReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return rsReturn
			End If
			My.Component.TestComplete.RestoreUserParameters(userParameters)
			rsReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return rsReturn
			End If

			rsReturn = My.Component.TestComplete.FinalTasks(Resources)
			If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return rsReturn
			End If

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_TestComplete_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw except

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete 'MyBase.TestComplete appelle les méthodes common. Si on utilise pas cette possibilité, supprimer la ligne.

	End Function

#End Region

	''' <summary>
	''' The parameter shadows the document field, so this method works on whatever document Test
	''' passes in.
	''' </summary>
	Private Function PlaceOk(ByVal document As InteropWord.Document) As Boolean
		Dim sTextBefore As String
		Dim afficherCodeChamp As Boolean

		TraceHelp.DebutTrace(Me.GetType.ToString, "PlaceOk")


		Try

			' Field codes are shown for the search below, and the user's previous setting is saved
			' here so it can be put back.
			afficherCodeChamp = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
			'sTextBefore contient le texte attendu, un espace, le champ entre ses deux caractères de délimitation, puis une parenthèse.
			sTextBefore = Resources.GetStringValue("Var_TextBeforexx") & Convert.ToChar(32) & Convert.ToChar(19) & document.Fields(1).Code.Text & Convert.ToChar(21) & ")"

			' The search string is the "Var_TextBeforexx" text, one space, Chr(19), the field code
			' text as is (not space-stripped as in Test), Chr(21), and ")". For example, a code of
			' " PAGEREF Yeats \h " must appear right after that text and a single space, and be
			' followed at once by the closing parenthesis. With field codes shown, the code
			' expects Content.Text to hold the code, not the result, between those two marks.
			If document.Content.Text.IndexOf(sTextBefore) = -1 Then
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = afficherCodeChamp
				Trace.TraceInformation("Retour : False")
				TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
				Return False
			End If

			' The saved view setting is restored before returning on both the False and the True
			' path.
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = afficherCodeChamp
			Trace.TraceInformation("Retour : True")
			TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk", "Retour : True")
			Return True
		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
			Throw
		Catch e As Exception
			Dim except As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceOk du point : " & Me.GetType.ToString, e)
			except.ErrorNumber = enuExceptionNumber.AU3x6809_PlaceOk_Error
			Trace.TraceError("Error : " & except.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
			Throw except
		End Try

	End Function

End Class
