Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The host drives this unit through PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete in that order. Fields filled in one phase are read in later ones, so the phases
''' depend on that order.
''' </summary>
Class AU2x6209
	Inherits AssignedUnitModel

	'--------------------------------------------
	' Membres de la classe AU2x6209
	'--------------------------------------------

	Dim userParameters As Tools.UserParameters									'Paramètres de l'application    
	''' <summary>
	''' This value is returned by TagDesignSM in InitComplete and handed to IsSlideMasterOK in
	''' PreTest.
	''' </summary>
	Dim shapeCount As Integer = 0												'Nombre de Shape dans la diapositive Master
	Dim shapeLayout As Integer = 0												'Nombre de Shape dans Le layout
	''' <summary>
	''' These level-2 ruler margins are captured in InitComplete, before the learner edits
	''' anything. The layout pair is compared in IsIndentLevelModified to detect changes to the
	''' layout ruler.
	''' </summary>
	Dim tabMasterLeft, tabMasterFirst, tabLayoutLeft, tabLayoutFirst As Single	'Propriétés des tabulations
	''' <summary>
	''' This is passed to TagShapeOk in PreTest and is not otherwise assigned before Test reads
	''' its ShapeIndex. Test therefore relies on PreTest having run first.
	''' </summary>
	Dim shapeStateJALRALOR2 As Tools.Tag.ShapeState									'Stockage des états des Tags (JALRALOR...)
	''' <summary>
	''' common and tag are created only with the instance and are set to Nothing in
	''' TestComplete. After TestComplete, this instance cannot go through InitComplete again.
	''' </summary>
	Dim common As New Tools.Common
	Dim tag As New Tools.Tag
	Dim customLayout As CustomLayout = Nothing
	Dim presentation As Presentation = Nothing


	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	' CONDITION : redéfinition nécessaire, sinon la propriété n'est pas accessible
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Each early return hands a non-Ready state to the host and closes the trace opened above.
	''' Every exit keeps DebutTrace and FinTrace paired.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Try
			'PowerPoint est-il installé ?
			Dim newReadyState As AssignedUnit.ReadyState
			newReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return newReadyState
			End If
			'======================================================================

			' Une fenêtre de dialogue est-elle ouverte ?
			newReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return newReadyState
			End If
			'==============================================================================================================

			'Tâches imperatives propres à toutes les unités (partie commune)
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
			'==============================================================================================================

			'Sauvegarde des paramètres de l'application
			userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
			'==============================================================================================================

			'Tâches imperatives propres à toutes les unités (partie propre à chaque unité)
			newReadyState = My.Component.PreInit.FinalTasks(Resources)
			' The application settings are already saved at this point, so userParameters is
			' set even when FinalTasks returns a non-Ready state and TestComplete has
			' something to restore.
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return newReadyState
			End If
			'==============================================================================================================

		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_PreInit_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw e
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
		Return MyBase.PreInit
	End Function

	Public Overrides Function Init() As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
		Dim folderInfos As FolderInfos
		Dim fileInfos As FileInfos
		Try

			Dim newReadyState As AssignedUnit.ReadyState

			'Tâches imperatives propres à toutes les unités (partie commune)
			newReadyState = My.Component.Init.CommonTasks(Resources, Paths)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
				Return newReadyState
			End If
			'==============================================================================================================

			'Copie des fichiers sources
			folderInfos = New FolderInfos()
			folderInfos.SourceFolder = Paths.SourceFilePath
			folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

			fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			folderInfos.FileInfosList.Add(fileInfos)

			FileSystem.FileCopy(folderInfos, False)
			'==============================================================================================================

			'Demarrage de PowerPoint
			My.Component.ApplicationManager.Application.Activate()
			'==========================

			'Ouverture du fichier de travail
			presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
			' The file is opened editable, not untitled and with a window, so the learner
			' works in the working copy and FileSave in InitComplete writes back to it.
			' ActiveWindow is only touched when Open returned a presentation.
			If presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			'==============================================================================================================

			'Sauvegarde des paramètres de la présentation
			My.Component.Init.SaveParamPresentation(userParameters)
			'==============================================================================================================

			'Tâches imperatives propres à toutes les unités (partie propre à chaque unité)
			My.Component.Init.FinalTasks( _
			Resources, _
			Paths, _
			userParameters)
			'==============================================================================================================

		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_Init_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw e
		Finally
			' This runs on every exit, including the early return above.
			folderInfos = Nothing
			fileInfos = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init
	End Function

	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try
			Dim newReadyState As AssignedUnit.ReadyState

			'Tâches imperatives propres à toutes les unités (partie commune)
			My.Component.InitComplete.CommonTasks(presentation)
			'==============================================================================================================

			'Activation de la diapositve
			My.Component.InitComplete.ActiveSlide( _
			PpViewType.ppViewNormal, _
			3, _
			True)
			'==============================================================================================================

			'Tagage des Shapes de la diapo 3
			'***************************************************************************************************************
			My.Component.InitComplete.TagShapes( _
			presentation, _
			3, _
			False _
			)

			'Tagage de la diapositive de Masters
			'***************************************************************************************************************
			shapeCount = tag.TagDesignSM(presentation, 0)
			'==============================================================================================================

			'Tagage de la diapositive de Layout
			'***************************************************************************************************************

			'Récupération du design de la diapositive 3 (BODY.1)
			customLayout = common.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1)
			' Slide 3's layout must be resolved before its second shape's ruler is read below.
			' customLayout is kept for PreTest, which checks the same layout again.
			shapeLayout = tag.TagSlideMasterLayout(customLayout)

			'Affichage de la règle horizontale
			'Vérifie si la règle horizontale est affichée (Affichage: True)
			If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") = False Then
				'Affiche la rêgle horizontale
				My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
			End If
			'==============================================================================================================

			'Récupération des tabulations du modèle de masque
			tabMasterLeft = presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).LeftMargin
			tabMasterFirst = presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).FirstMargin

			'Récupération des tabulations du modèle de Layout
			tabLayoutLeft = customLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin
			' Shape 2 of the layout and shape 2 of slide 3 are taken by position. A different
			' shape order on either changes what is captured.
			tabLayoutFirst = customLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin
			' The paragraph count of the exercise text is stored before the learner edits it.
			' PreTest passes it to IsNumberparagraphOK, and Test reads paragraphs 1 to 9, so
			' the exercise text needs at least nine paragraphs.
			userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
			' The file is saved after tagging and reading the reference values, so the working
			' copy holds this state before the learner starts.
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
			'==============================================================================================================

			'Tâches imperatives propres à toutes les unités (partie propre à chaque unité)
			newReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
				Return newReadyState
			End If
			'==============================================================================================================

		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_InitComplete_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw e
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Each check returns its non-Ready state at the first failure, so the order decides which
	''' message the learner sees. File and tags are checked first, then the paragraph count,
	''' then the slide master, and last the layout indent.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try
			Dim newReadyState As AssignedUnit.ReadyState


			'Tâches imperatives propres à toutes les unités (partie commune)
			newReadyState = My.Component.PreTest.CommonTasks(Resources)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Activation du client et de Powerpoint si une présentation est ouverte ou non
			My.Component.ApplicationManager.Activate(False)
			'==============================================================================================================

			'Récupération de la présentation
			newReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Vérifie qu'au moins une présentation est active dans l'appli 
			newReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'CONDITION : contrôle de la présence du Tag JALRALOR1
			newReadyState = My.Component.PreTest.TagOk(Resources, presentation)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Vérifie si toutes les diapositives de la présentation ont été finalisées
			newReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'CONDITION : contrôle de la présence du Tag JALRALOR2
			'Application du Tag JALRALOR2, si tag présent (True = Application du tag autorisize dans PreTestOk)
			newReadyState = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2, False)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Contrôle du nombre de paragraphes dans le texte de la Shape
			newReadyState = My.Component.PreTest.IsNumberparagraphOK( _
			Resources, _
			presentation, _
			3, _
			shapeStateJALRALOR2.ShapeIndex, _
			userParameters.NumberParagraph)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Contrôle du masque des diapositives
			newReadyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Contrôle du retrait
			'***************************************************************************************************************
			newReadyState = Me.IsIndentLevelModified(Me.Resources, presentation, customLayout)
			' Editing the layout ruler leads to a warning and a retry rather than to a failed
			' attempt.
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

			'Tâches imperatives propres à toutes les unités (partie propre à chaque unité)
			newReadyState = My.Component.PreTest.FinalTasks(Resources)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return newReadyState
			End If
			'==============================================================================================================

		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_PreTest_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw e
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest
	End Function

	''' <summary>
	''' A wrong answer is not an error here. Each failed check sets Score to 0 with its own
	''' message and still returns Ready; only exceptions leave through the catch blocks. The
	''' checks run in the order D, A, B, C, and the first failure decides the message.
	''' </summary>
	Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
		result = New Interfaces.AssignedUnit.Result
		Dim textFrame2 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
		Try
			Dim leftValueMin, firstValueMin, leftValueMax, firstValueMax As Double

			'Valeurs standards de retrait à gauche, puces et tabulations
			'***************************************************************************************************************

			'PARAMETRES REGIONAUX
			If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
				' The bounds are in points and are compared after rounding to three decimals.
				' For example, 113.3864 rounds to 113.386 and passes, while 113.3866 rounds to
				' 113.387 and fails.
				leftValueMin = 112.625
				leftValueMax = 113.386
				' First-line values are negative, so firstValueMin is the bound nearer zero.
				' The accepted range is -36 to -27.78 here and -36.375 to -36 below.
				firstValueMin = -27.78
				firstValueMax = -36
			Else				' CONTEXT : UK 
				leftValueMin = 108
				leftValueMax = 108.375
				firstValueMin = -36
				firstValueMax = -36.375
			End If
			'=======================================================================================================

			'Niveau hiérarchique des paragraphes
			'***************************************************************************************************************
			For p As Integer = 5 To 7
				' IndentLevel is 1-based, so 2 is the level just below the top one. Paragraphs
				' 5 to 7 are the three that must sit at that level.
				If presentation.Slides(3).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(p).IndentLevel <> 2 Then
					result.Score = 0
					result.Message = Me.Resources.GetStringValue("Html_Response_D")
					Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next
			'==============================================================================================================

			'Retrait à gauche défini
			'***************************************************************************************************************
			textFrame2 = presentation.Slides(3).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame2
			' ParagraphFormat on TextFrame2 exposes LeftIndent and FirstLineIndent per
			' paragraph. IndentLevel above is read through TextFrame.
			For p As Integer = 5 To 7

				' Math.Round without a mode rounds midpoints to even, so a value exactly
				' halfway between thousandths can land on either side of a bound.
				If Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.LeftIndent, 3) < leftValueMin Or Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.LeftIndent, 3) > leftValueMax Then
					result.Score = 0
					result.Message = Me.Resources.GetStringValue("Html_Response_A")
					Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If

			Next
			'==============================================================================================================

			'Retrait à gauche non défini
			'***************************************************************************************************************

			For p As Integer = 1 To 9
				' Paragraphs 1 to 4, 8 and 9 must not carry the target left indent. Any value
				' inside the same range fails, so only the three target paragraphs may be
				' moved.
				If p < 5 Or p > 7 Then
					If Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.LeftIndent, 3) >= leftValueMin And Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.LeftIndent, 3) <= leftValueMax Then
						result.Score = 0
						result.Message = Me.Resources.GetStringValue("Html_Response_B")
						Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
						Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
					End If

				End If
			Next
			'==============================================================================================================

			'Retrait 1ère ligne défini
			'***************************************************************************************************************

			For p As Integer = 5 To 7
				' This check runs last, so a paragraph with both a wrong left indent and a
				' wrong first-line indent gets response A, not C.
				If Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.FirstLineIndent, 3) < firstValueMax Or Math.Round(textFrame2.TextRange.Paragraphs(p).ParagraphFormat.FirstLineIndent, 3) > firstValueMin Then

					result.Score = 0
					result.Message = Me.Resources.GetStringValue("Html_Response_C")
					Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If

			Next
			'==============================================================================================================

			result.Score = 100
			result.Message = Resources.HtmlWellDone
		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_Test_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw e
		Finally
			' This runs on every exit, including the early score-0 returns.
			textFrame2 = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' When CommonTasks is not Ready, only a FatalError closes the files. Application settings
	''' are still restored in that branch, also when the close itself fails.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try
			Dim newReadyState As AssignedUnit.ReadyState

			'Tâches imperatives propres à toutes les unités (partie commune)
			newReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				'Fermer tous les fichiers ouverts          
				If newReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
					If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return readyState
					End If
				End If

				' This is reached for every non-Ready state except a failed close after a
				' FatalError, which restores them itself.
				My.Component.TestComplete.RestoreParamApplication(userParameters)
				Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return newReadyState
			Else

				'Restauration de la config de la présentation
				My.Component.TestComplete.RestoreParamPresentation(userParameters)
				'-----------------------------------------------------------

				'Fermeture du fichier de travail (si ouvert)
				My.Component.TestComplete.CloseWorkingFile(
				Resources,
				1)
				'-----------------------------------------------------------

				'Fermer tous les fichiers ouverts          
				newReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
				' Presentation settings are restored and the working file closed before this
				' point. Application settings are restored only after the other files have
				' closed.
				If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
					Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
					Return newReadyState
				End If
				'-----------------------------------------------------------

				'Restauration de la config de l'applicatif
				My.Component.TestComplete.RestoreParamApplication(userParameters)
				'-----------------------------------------------------------

				'Fermer tous les fichiers ouverts          
				newReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
				If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
					Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
					Return newReadyState
				End If
				'===========================================================

				'Referme l'application si une présentation a été ouverte seule pour la tester
				My.Component.TestComplete.QuitAppForHiddenPresentation()
				'-----------------------------------------------------------

				'Tâches imperatives propres à toutes les unités (partie propre à chaque unité)
				newReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
				If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
					Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
					Return newReadyState
				End If
			End If
			'==============================================================================================================

		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_TestComplete_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw e
		Finally
			' This runs on every exit, so the references are dropped even when a cleanup step
			' above returns early or throws.
			presentation = Nothing
			common = Nothing
			customLayout = Nothing
			tag = Nothing
			shapeStateJALRALOR2 = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete
	End Function


	'***************************************************************************************************************
	' Vérifie si le retrait du texte a été modifé l'utilisateur
	Private Function IsIndentLevelModified(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Presentation, ByVal customLayout As CustomLayout) As AssignedUnit.ReadyState
		Dim mbContent As New MessageBoxContent
		Tracehelp.DebutTrace(Me.GetType.ToString(), "IsIndentLevelModified")
		Dim selectNamesLayoutLevel3 As Boolean = False
		Try
			'****************************************************************************************************
			'Vérifie si le niveau hiérarchique 2 est utilisé sur le layout et le Master
			If customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Or presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Then
				' Or evaluates both operands. If either the layout's or the master's second
				' paragraph is not at level 2, the warning is raised.
				Tracehelp.FinTrace(Me.GetType.ToString(), "IsIndentLevelModified", "False")
				selectNamesLayoutLevel3 = True 'CONDITION : le paragraphe a été modifié
			End If

			'CONDITION : les marqueurs des tabulations ont été modifiés
			If customLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin <> tabLayoutFirst Or customLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin <> tabLayoutLeft Then
				' This is an exact equality test against the values captured in InitComplete,
				' so any change to either margin, however small, triggers the warning.
				Tracehelp.FinTrace(Me.GetType.ToString(), "IsIndentLevelModified", "False")
				selectNamesLayoutLevel3 = True
			End If

			'Affichage d'une fenètre de dialogue et relancement du test
			'=======================================================================================================
			'CONDITION : les marqueurs ont été modifiés
			If selectNamesLayoutLevel3 = True Then
				' ShowDialogAndStartAgain carries the warning so the host shows it and runs
				' the test again. No score is set on this path.
				With mbContent
					.Message = resources.GetStringValue("General_Message_N")
					.Title = resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Exclamation
				End With
				Tracehelp.FinTrace(Me.GetType.ToString(), "IsIndentLevelModified", "ShowDialogAndStartAgain")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mbContent)
			End If
			'==============================================================================================================
			Tracehelp.FinTrace(Me.GetType.ToString(), "IsIndentLevelModified", "Ok")
			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
		Catch ex As Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString(), "IsIndentLevelModified")
			Throw
		Catch ex As Exception
			Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction IsIndentLevelModified", ex)
			e.ErrorNumber = CInt(enuExceptionNumber.AU2x6209_IsIndentLevelModified_Error)
			'CONDITION : trace du stacktrace foudroyante
			Trace.TraceError("Error : " & e.ToString())
			Throw e
		End Try
	End Function
	'==============================================================================================================

	Friend Enum enuExceptionNumber As Integer
		''' <summary>
		''' The numbers are consecutive, one per phase, so the error number identifies which
		''' method wrapped the exception.
		''' </summary>
		AU2x6209_PreInit_Error = 22492597
		AU2x6209_Init_Error = 22492598
		AU2x6209_InitComplete_Error = 22492599
		AU2x6209_PreTest_Error = 22492600
		AU2x6209_Test_Error = 22492601
		AU2x6209_TestComplete_Error = 22492602
		AU2x6209_IsIndentLevelModified_Error = 22492603
	End Enum

End Class
