' Drives one PowerPoint exercise through the assigned-unit lifecycle: preparation checks, copying
' and opening a working presentation, tagging its shapes, readiness checks, grading the learner's
' edits, and then restoring settings and closing files. The steps share state across calls.
' userParameters is captured in PreInit and used by Init and TestComplete, while presentation is
' opened in Init, read by InitComplete, PreTest and Test, and released in TestComplete, so the
' overrides must run in that order. Each step returns at once with the first non-Ok ReadyState
' from a helper, and otherwise defers to the base implementation. Every method rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own number from
' enuExceptionNumber.
Imports System.ComponentModel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x6213
	Inherits AssignedUnitModel


#Region " Fields and Properties "

	''' <summary>
	''' Application settings captured by SaveParamApplication in PreInit. It is passed to the
	''' presentation save and FinalTasks in Init and to both restore calls in TestComplete, so it
	''' stays Nothing if PreInit returned before reaching that capture.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Working presentation opened in Init. It is set back to Nothing in TestComplete's Finally
	''' block whatever the outcome.
	''' </summary>
	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	Public Overrides ReadOnly Property Guid As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Reads and writes pioPaths; every lifecycle step hands this object to the helpers that build
	''' source, destination and working-file paths.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region


#Region " Methods "

	''' <summary>
	''' Runs the checks in sequence: application installed, then dialog box closed, then common
	''' tasks, settings capture and final tasks. A non-Ok result from either opening check is
	''' returned at once, so the later steps, including the capture of userParameters, are skipped.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'-- Tests finaux
			Dim tmpRead As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return tmpRead
			End If
			tmpRead = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return tmpRead
			End If
			'-- Taches communes
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
			'-- Sauvegarde des paramètres Application
			userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
			'-- Taches de fin de page
			tmpRead = My.Component.PreInit.FinalTasks(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return tmpRead
			End If
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			' This exception already carries its own error number, so it propagates unchanged once
			' the trace is closed.
			Throw
		Catch ex As Exception
			' Any other failure is wrapped so callers see one exception type tagged
			' AU2x6213_PreInit_Error, with the original kept as the inner exception.
			Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_PreInit_Error
			Trace.TraceError("Error : " + newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw newEx
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every check returned Ok.
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Copies the source file into the destination folder, opens the copy as the working
	''' presentation in a window, maximizes it and records presentation settings. Init.CommonTasks
	''' must return Ok first; otherwise nothing is copied or opened.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim files As FileInfos
		Dim folders As FolderInfos
		Try
			'-- Tâches communes
			Dim tmpRead As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return tmpRead
			End If
			'-- Traitement
			folders = New FolderInfos
			'Chemin du dossier source pour la copie d'image
			folders.SourceFolder = Paths.SourceFilePath
			'Chemin du dossier destination 
			folders.DestinationFolder = Paths(Resources)
			'Déclaration des fichiers à utiliser
			files = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			' Adds a single source/destination pair, with both names taken from the resources. The
			' destination name is reused below to locate the working file, and again in PreTest.
			folders.FileInfosList.Add(files)
			'Copie des fichier dans le cache Client
			FileSystem.FileCopy(folders, False)
			'Activation de l'Application
			My.Component.ApplicationManager.Application.Activate()
			'Ouverture de la présentation
			Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
			' The working file was opened read-write, as a named file and with a window (the three
			' MsoTriState arguments of Presentations.Open). ActiveWindow is therefore that file's
			' window, and it is maximized only when the open returned a presentation.
			If Not Me.presentation Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If
			'-- Sauvegarde des paramètres d'une présentation
			My.Component.Init.SaveParamPresentation(Me.userParameters)
			'-- Opération de fin de page
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_Init_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw newEx
		Finally
			' Drops the local references on every exit, including the early return above.
			folders = Nothing
			files = Nothing
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	''' <summary>
	''' Prepares the opened presentation: common tasks, slide activation, a switch to outline view
	''' (which Test later checks through GetPressedMso), tagging of every slide's shapes, and then a
	''' save so the tags are stored in the working file before grading.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			'-- Tâches communes
			My.Component.InitComplete.CommonTasks(Me.presentation)
			'-- Active / Selectionnne la première slide
			My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
			'-- On passe en affichage plan
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewOutlineViewPowerPoint")
			'-- On tag toutes les shapes sans doublon
			For i As Integer = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
				' Test requires shape 1 of every slide to carry JALRALOR1 and shape 2 to carry
				' JALRALOR2.
				My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, i, False)
			Next

			'-- sauvegarde
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
			'-- Opération de fin de page
			Dim tmpRead As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			' A non-Ok final result is returned before the base call; the file has already been
			' saved at this point.
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return tmpRead
			End If
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_InitComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw newEx
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function


	''' <summary>
	''' Checks, in order, that the working presentation can be retrieved by its destination file
	''' name, that it is active, that it passes the tag check, and that it passes the slide check
	''' with a count of 5, matching the five slides Test reads. Each helper's non-Ok state is
	''' returned at once, so Test only meets a presentation that passed them all.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			'-- Taches communes
			Dim tmpRead As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
			'-- Activation de la présentation
			My.Component.ApplicationManager.Activate(False)
			'-- Récupération de la présentation
			tmpRead = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
			'-- Vérifie que la présentation est active
			tmpRead = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
			'-- Check Latending avant le test
			tmpRead = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
			'-- Vérifie que la présentation contient 5 slides
			tmpRead = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
			'-- Taches de fin de page
			tmpRead = My.Component.PreTest.FinalTasks(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return tmpRead
			End If
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_PreTest_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw newEx
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	''' <summary>
	''' Grades the learner's work into result and reports ReadyState Ok whenever it finishes without
	''' an exception. A failed exercise is expressed only through Score 0 and a response message.
	''' Checks stop at the first failure: a slide show or the wrong view gives Html_Response_A,
	''' missing, untagged or empty shapes give Html_Response_C, and outline text that does not match
	''' the titles gives Html_Response_B.
	''' </summary>
	Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
		Dim toolsCommon As Tools.Common
		Dim pptPane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
		Dim shapeTag As New Tag
		Dim docWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
		toolsCommon = New Tools.Common
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
		' Initialisation du tableau de resultat
		result = New Result
		Try
			'---- La présentation est-elle en mode slide show ?
			If toolsCommon.getSlideShowWindowPresentation(presentation) IsNot Nothing Then
				' A running slide show of this presentation counts as the wrong view.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			'-- Mode plan IHM ?
			If Not (presentation.Windows.Item(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint")) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			'-- Vérifie le nb de shapes par slide
			For i As Integer = 1 To 5
				' Slides 1 to 5 are indexed because PreTest ran the slide check with 5. The count
				' test comes first so that Shapes(2) below is a valid index.
				If Me.presentation.Slides(i).Shapes.Count < 2 Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				Else
					' Shape order inside the slide matters: the tagged shapes must still sit at
					' indexes 1 and 2.
					If Not shapeTag.CheckTag(Me.presentation.Slides(i).Shapes(1), "JALRALOR1") Or Not shapeTag.CheckTag(Me.presentation.Slides(i).Shapes(2), "JALRALOR2") Then
						result.Score = 0
						result.Message = Resources.GetStringValue("Html_Response_C")
						Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
						Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
					End If
				End If
				'--Vérifie que l'userinterface n'a pas été modifiée
				If Me.presentation.Slides(i).Shapes.Item(1).TextFrame.HasText = MsoTriState.msoFalse Or Me.presentation.Slides(i).Shapes.Item(2).TextFrame.HasText = MsoTriState.msoFalse Then
					' An emptied first or second shape on any slide counts as a modified layout,
					' not as a wrong answer.
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next
			'-- Récuperation des noms des titres pour le contrôle
			'-- On vérifie que l'utilisateur a saisi la réponse attendue pour chaque titre de slide
			Dim textTitle1, textTitle2, textTitle3, textTitle4, textTitle5 As String
			' Shape 1 is the shape tagged JALRALOR1, so these are the five slide titles in
			' their current slide order.
			textTitle1 = Me.presentation.Slides(1).Shapes.Item(1).TextFrame.TextRange.Text
			textTitle2 = Me.presentation.Slides(2).Shapes.Item(1).TextFrame.TextRange.Text
			textTitle3 = Me.presentation.Slides(3).Shapes.Item(1).TextFrame.TextRange.Text
			textTitle4 = Me.presentation.Slides(4).Shapes.Item(1).TextFrame.TextRange.Text
			textTitle5 = Me.presentation.Slides(5).Shapes.Item(1).TextFrame.TextRange.Text
			'-- On lance la méthode vérifiant l'ordre des slides
			If Not CheckLayout(textTitle1, textTitle2, textTitle3, textTitle4, textTitle5) Then
				' The shapes exist, are tagged and hold text, so a failure here means only that
				' the outline text differs from the titles read above.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'-- L'utilisateur est enfin arrivé jusqu'ici, bien joué !
			result.Score = 100
			' Reached only after all five slides and the outline check have passed; HtmlWellDone
			' is used in place of the response keys.
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_Test_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw newEx
		Finally
			' Locals are cleared on every path, including the early returns with score 0.
			shapeTag = Nothing
			pptPane = Nothing
			docWindow = Nothing
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' Restores the environment after grading. On any non-Ok common result, application settings
	''' are restored before returning. On the normal path, presentation settings are restored before
	''' the working file is closed; then other files are closed, application settings are restored,
	''' files in the folders are closed, and PowerPoint is quit if the working file was hidden.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			'-- Taches communes
			Dim tmpRead As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Only the None state gets the extra folder cleanup. If that cleanup is not Ok,
				' its own state is returned instead of tmpRead.
				If tmpRead.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					'Fermeture de tous les fichier présent dans les dossiers JALRALOR
					Dim res As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return res
					End If
				End If
				'-- On restaure les paramètres Application
				My.Component.TestComplete.RestoreParamApplication(userParameters)
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return tmpRead
			End If
			'-- On restaure les paramètres
			My.Component.TestComplete.RestoreParamPresentation(userParameters)
			'-- Fermeture du fichier de travail
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
			'-- Fermeture de tous les autres documents
			tmpRead = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return tmpRead
			End If
			'-- On restaure les paramètres Application
			My.Component.TestComplete.RestoreParamApplication(userParameters)
			'-- Fermeture de tous les fichier présent dans les dossiers JALRALOR
			tmpRead = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return tmpRead
			End If
			'-- On quitte l'application si le fichier de travail était masqué
			My.Component.TestComplete.QuitAppForHiddenPresentation()
			'-- Taches de fin de page
			tmpRead = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If tmpRead.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return tmpRead
			End If
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_TestComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw newEx
		Finally
			' Released whatever the outcome, so a new cycle needs Init to open the file again.
			presentation = Nothing
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function


	''' <summary>
	''' Compares the outline view text with the five titles. It remembers the current slide, pane
	''' and text selection, finds the outline pane, activates it, selects all, and reads the
	''' selection's text ranges. It returns False unless the range count is 1 or 5. With one range
	''' the joined text must match; with five ranges it returns True without comparing text. Every
	''' normal return first calls ReInitView to put the user's view back.
	''' </summary>
	Private Function CheckLayout(ByVal textTitle1 As String, ByVal textTitle2 As String, ByVal textTitle3 As String, ByVal textTitle4 As String, ByVal textTitle5 As String) As Boolean
		Dim activePane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
		Dim activePaneIndex As Integer
		Dim activeTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
		Dim ppt As Microsoft.Office.Interop.PowerPoint.Application
		Dim pauOutlineView As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
		Dim textCheck As String = String.Empty
		Dim textsRange2 As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

		Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
		Try
			ppt = My.Component.ApplicationManager.Application
			' Captured before SelectAll changes the selection, so ReInitView can return to this
			' slide.
			activePaneIndex = ppt.ActiveWindow.Selection.SlideRange.SlideNumber
			activePane = ppt.ActiveWindow.ActivePane
			' A text selection is kept only when one exists; otherwise activeTextRange stays
			' Nothing and ReInitView skips reselecting.
			If ppt.ActiveWindow.Selection.Type = Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionText Then activeTextRange = ppt.ActiveWindow.Selection.TextRange
			'On récupère la zone de la vue plan pour effectuer la selection globale
			For i = 1 To ppt.ActiveWindow.Panes.Count
				' The first pane whose view type is outline is taken. If none is found,
				' pauOutlineView stays Nothing, and activating it below raises an error that
				' surfaces as AU2x6213_CheckLayout_Error.
				If ppt.ActiveWindow.Panes.Item(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
					pauOutlineView = My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(i)
					Exit For
				End If
			Next
			'On selectionne la zone
			If Not activePane Is pauOutlineView Then pauOutlineView.Activate()
			'On selectionne toute la page
			ppt.CommandBars.ExecuteMso("SelectAll")
			'On vérifie qu'il y a bien 5 zones de textes présentes
			textsRange2 = ppt.ActiveWindow.Selection.TextRange
			' Lets only counts 1 and 5 through; for example, a count of 3 gives False.
			If Not textsRange2.Count = 1 And Not textsRange2.Count = 5 Then
				ReInitView(activePaneIndex, activePane, activeTextRange)
				Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
				Return False
			End If
			'-- on test tous les textes en 1 bloc
			If textsRange2.Count = 1 Then
				' Each title is followed by vbCr, including the last. Example: titles Intro, Plan,
				' Data, Cost, End build Intro vbCr Plan vbCr Data vbCr Cost vbCr End vbCr. Both
				' sides are lowercased, so INTRO in the outline still matches, while any extra or
				' missing line makes the strings differ.
				textCheck = textTitle1 & vbCr & textTitle2 & vbCr & textTitle3 & vbCr & textTitle4 & vbCr & textTitle5 & vbCr
				If Not textCheck.ToLower = textsRange2.Text.ToLower Then
					ReInitView(activePaneIndex, activePane, activeTextRange)
					Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
					Return False
				End If
			End If
			'-- on quitte la selection sélectionne
			ReInitView(activePaneIndex, activePane, activeTextRange)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
			Return True
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_CheckLayout_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
			Throw newEx
		Finally
			' Only these locals are cleared here; activePane and activeTextRange were already
			' handed to ReInitView.
			ppt = Nothing
			pauOutlineView = Nothing
			textsRange2 = Nothing
		End Try
	End Function

	''' <summary>
	''' Puts the view back to the state captured in CheckLayout. It goes to the saved slide number,
	''' reactivates the saved pane, and reselects the saved text only when that text is not empty.
	''' </summary>
	Private Sub ReInitView(ByVal numSlide As Integer, ByVal activePane As Microsoft.Office.Interop.PowerPoint.Pane, ByVal activeTextRange As Microsoft.Office.Interop.PowerPoint.TextRange)
		Try
			Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "ReInitView")
			My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(numSlide)
			activePane.Activate()
			If Not activeTextRange Is Nothing Then
				If Not activeTextRange.Text = String.Empty Then activeTextRange.Select()
			End If
		Catch ex As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", ex)
			newEx.ErrorNumber = enuExceptionNumber.AU2x6213_ReInitView_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
			Throw newEx
		Finally
			' Clearing the ByVal parameters affects only this method's copies of the references;
			' the caller's variables are unchanged.
			activePane = Nothing
			activeTextRange = Nothing
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
	End Sub

#End Region

#Region " Code Exception "

	''' <summary>
	''' Numbers start at 22492626 and each following member adds one, so AU2x6213_Init_Error is
	''' 22492627 and AU2x6213_ReInitView_Error is 22492633. Inserting a member in the middle would
	''' shift every later number.
	''' </summary>
	Enum enuExceptionNumber As Integer
		AU2x6213_PreInit_Error = 22492626
		AU2x6213_Init_Error
		AU2x6213_InitComplete_Error
		AU2x6213_PreTest_Error
		AU2x6213_Test_Error
		AU2x6213_TestComplete_Error
		AU2x6213_CheckLayout_Error
		AU2x6213_ReInitView_Error
	End Enum

#End Region

End Class
