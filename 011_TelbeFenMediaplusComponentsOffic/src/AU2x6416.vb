Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ApplicationManager = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager

''' <summary> 
''' UA2X-6416 / UA : Créer un lien hypertexte vers un autre emplacement de la présentation
''' Status = Analyse
''' </summary>
Class AU2x6416
	Inherits AssignedUnitModel

	'classe UserParameters dédiée à la gestion des paramètres d'application
	Private userParameters As UserParameters

	'classe ShapeState dédiée à la gestion Tag
	Private returnShapeState As ShapeState

	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	''' <summary>
	''' Enum des exceptions
	''' </summary> 
	Friend Enum enuExceptionNumber
		''' <summary>Erreur sur la phase PreInit</summary>
		AU2x6416_PreInit_Error = 22492892
		''' <summary>Erreur sur la phase Init</summary>
		AU2x6416_Init_Error = 22492893
		''' <summary>Erreur sur la phase Init Complete</summary>
		AU2x6416_InitComplete_Error = 22492894
		''' <summary>Erreur sur la phase PreTest</summary>
		AU2x6416_PreTest_Error = 22492895
		''' <summary>Erreur sur la phase Test</summary>
		AU2x6416_Test_Error = 22492896
		''' <summary>Erreur sur la phase Test Complete</summary>
		AU2x6416_TestComplete_Error = 22492897
	End Enum

	''' <summary>
	''' Guid de la classe.
	''' </summary>
	Public Overrides ReadOnly Property Guid As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary> 
	''' Property de type paths, retourne l'objet Pio.Paths 
	''' </summary> 
	Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
			Me.pioPaths = value
		End Set
	End Property

	''' <summary>Pré-initialisation de la classe.</summary>
	''' <returns> ReadyState )</returns>
	''' <remarks>
	''' Cette méthode vérifie que l'application est installée et qu'aucune boîte de dialogue n'est ouverte, appelle la tache commune de pré-initialisation, sauvegarde les paramètres de l'application, puis appelle la tache commune de finalisation de pré-initialisation.
	'''  </remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

#End Region

		Try
			'Test si l'application est installée
			Dim olNotClosedDialogBoxes As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(resources)

			' Each check returns at the first non-Ok state, so later steps and MyBase.PreInit
			' run only when all earlier ones pass.
			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region
				Return olNotClosedDialogBoxes

			End If

			' Test si une boite de dialogue est ouverte pour ne pas démarrer le test
			olNotClosedDialogBoxes = My.Component.PreInit.IsDialogBoxClosed(resources)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region
				Return olNotClosedDialogBoxes
			End If

			'Tache commune à toutes les classes
			My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths, Nothing)

			' Sauvegarde des paramètres de l'application
			userParameters = My.Component.PreInit.SaveParamApplication(resources)

			' Application settings are saved above, before FinalTasks. If FinalTasks returns
			' non-Ok, MyBase.PreInit is skipped but userParameters stays set for TestComplete
			' to restore.
			olNotClosedDialogBoxes = My.Component.PreInit.FinalTasks(resources)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region
				Return olNotClosedDialogBoxes

			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region
			' Exceptions already of this type are rethrown unchanged with Throw, keeping their
			' stack and error number; only other exceptions are wrapped below. Every phase
			' follows this pattern.
			Throw

		Catch ex As Exception

			Dim olEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

			' Each phase sets its own number from enuExceptionNumber, so the failing phase can
			' be told apart.
			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_PreInit_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region

			Throw olEx

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

#End Region
		Return MyBase.PreInit

	End Function

	''' <summary>Initialisation de la classe.</summary>
	'''<returns>Readystate.</returns>
	''' <remarks>
	''' Cette méthode appelle la tache commune à toutes les classes PowerPoint, copie le fichier de travail dans le dossier des composants, ouvre la présentation dans PowerPoint, sauvegarde les paramètres de la présentation, puis appelle la tache commune de finalisation.
	'''     </remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState

#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

#End Region

		Dim fis As FileInfos
		Dim fos As FolderInfos

		Try
			'tache commune à toutes les classes PowerPoint
			Dim olExit As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.resources, Me.Paths)

			If olExit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Init")

#End Region

				Return olExit

			End If



			'Copie des fichiers du dossier media dans le dossier composant
			fos = New FolderInfos
			fos.SourceFolder = Me.Paths.SourceFilePath
			' The destination is the folder given by Paths(resources); TestComplete clears it
			' with CloseAllFilesInJalralorFolders.
			fos.DestinationFolder = Me.Paths(Me.resources)

			fis = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
			fos.FileInfosList.Add(fis)
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fos, False)

			'--------------------------------------------------------
			'ouverture de Powerpoint avec la présentation
			'--------------------------------------------------------
			ApplicationManager.Application.Activate()
			' The copy named by File_DestinationName_1 is opened, not the source file, so the
			' learner works on the copy in the component folder.
			presentation = ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.resources, resources.GetStringValue("File_DestinationName_1")))

			' The window is maximised only when Open returned a presentation.
			If Not presentation Is Nothing Then
				ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If


			'sauvegarde des paramètres
			My.Component.Init.SaveParamPresentation(userParameters)

			'tache commune à toutes les classes
			My.Component.Init.FinalTasks(resources, Paths, userParameters)

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "Init")

#End Region
			Throw

		Catch ex As Exception
			Dim olEx As WindowsApplicationException

			olEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_Init_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "Init")

#End Region
			Throw olEx

		Finally
			' Cleared in Finally so the locals are dropped whether Init returns early, fails
			' or completes.
			fos = Nothing
			fis = Nothing

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "Init")

#End Region

		Return MyBase.Init

	End Function

	''' <summary>
	''' Initalisation complémentaire de la classe
	''' </summary>
	''' <remarks>
	''' Cette méthode appelle la tache commune, active le slide 1 en mode normal, tague les shapes des slides 1 et 5, enregistre le fichier grâce à la méthode ExecuteMso de l'objet Application.CommandBars, puis appelle la tache commune de finalisation.
	''' </remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

#End Region

		Try
			'Tache commune à la classe PowerPoint
			My.Component.InitComplete.CommonTasks(presentation)

			'----------------------------------------------------------
			'Sollicitation du slide 1
			'----------------------------------------------------------
			My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

			''----------------------------------------------------------
			''Tagage des shapes des slides 1 et 5
			''----------------------------------------------------------
			My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 1, False)
			' Slide 5 is tagged as well as slide 1, since Test checks the link target against
			' slide 5. The FileSave that follows stores these tags in the working file before
			' the learner starts.
			My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 5, False)

			''----------------------------------------------------------
			''Enregistrement du fichier
			''----------------------------------------------------------
			ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			''------------------------------------------------
			'' Tache commune : finalisation de la classe
			''------------------------------------------------
			Dim olNotClosedDialogBoxes As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(resources, Paths)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

#End Region

				Return olNotClosedDialogBoxes

			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

#End Region
			Throw

		Catch ex As Exception

			Dim olEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_InitComplete_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

#End Region
			Throw olEx

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

#End Region
		Return MyBase.InitComplete

	End Function

	''' <summary> 
	''' Tâche réalisée avant le test 
	''' </summary> 
	''' <remarks> 
	''' 1 - Vérifications complétant la tache commune. <br/> 
	''' 2 - Tache commune : verifie l'ouverture de PowerPoint <br/> 
	''' 3 - Appel de la tâche de pretest de la classe mère <br/> 
	''' </remarks> 
	''' <returns> ReadyState </returns> 
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

#End Region

		Try
			Dim olNotClosedDialogBoxes As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(resources)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

			ApplicationManager.Activate(False)


			'---------------------------------------
			'  Vérification si la présentation de travail est ouverte
			'-----------------------------------------
			olNotClosedDialogBoxes = My.Component.PreTest.GetPresentation(resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If


			olNotClosedDialogBoxes = My.Component.PreTest.IsPresentationActive(resources, presentation)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

			' Vérification que tous les tags sont présents.
			olNotClosedDialogBoxes = My.Component.PreTest.TagOk(resources, presentation)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

			' Vérification que tous les slides sont présents.
			olNotClosedDialogBoxes = My.Component.PreTest.SlidesOk(resources, presentation, 5)


			' SlidesOk is given 5 because Test reads Slides(5) on every run.
			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

			' Checks the shape tagged JALRALOR2 on slide 1, with returnShapeState passed in;
			' Test itself looks up JALRALOR1.
			olNotClosedDialogBoxes = My.Component.PreTest.TagShapeOk(resources, presentation, 1, "JALRALOR2", returnShapeState, False)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

			olNotClosedDialogBoxes = My.Component.PreTest.FinalTasks(resources)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region

				Return olNotClosedDialogBoxes

			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region
			Throw

		Catch ex As Exception

			Dim olEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_PreTest_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region
			Throw olEx

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

#End Region
		Return MyBase.PreTest

	End Function


	''' <summary> 
	''' Test l'existence d'un lien 
	''' </summary> 
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

		Dim olTag As New Tag()
		Dim olShapeState As New Tag.ShapeState
		Dim osJalralorShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

		Dim osShapeText() As String

#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

#End Region

		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
		Try
			'--------------------------------------------
			' Solicitation du Shape contenant les liens
			'--------------------------------------------
			olShapeState = olTag.CheckPresentationShape(presentation, 1, "JALRALOR1", True)

			osJalralorShape = presentation.Slides(1).Shapes(olShapeState.ShapeIndex)


			'--------------------------------------------
			'L'utilisateur a modifié le shape contenant le texte
			'--------------------------------------------
			If osJalralorShape.Type <> Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
				' Every scoring branch returns ReadyState Ok: a wrong answer is a score of 0,
				' not an error. The order of the checks decides the message: B, then D, then
				' A, then C.
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_B")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'--------------------------------------------
			'L'utilisateur a modifié le texte du lien
			'--------------------------------------------
			If osJalralorShape.TextFrame.TextRange.Text <> resources.GetStringValue("Var_TextLinkSlide1") Then
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_B")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'--------------------------------------------
			' Aucun Hyperlink
			'--------------------------------------------
			If presentation.Slides(1).Hyperlinks.Count = 0 Then
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_D")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'--------------------------------------------
			'  L'utilisateur a modifié le texte lié au lien
			'--------------------------------------------
			If presentation.Slides(1).Hyperlinks(1).Type <> Microsoft.Office.Core.MsoHyperlinkType.msoHyperlinkRange OrElse presentation.Slides(1).Hyperlinks(1).TextToDisplay.ToLower <> resources.GetStringValue("Var_TextLinkSlide1").ToLower Then
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_A")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If


			'--------------------------------------------
			'  Le lien ne pointe vers aucun emplacement de la présentation
			'-------------------------------------------
			If presentation.Slides(1).Hyperlinks(1).SubAddress Is Nothing Then
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_C")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The SubAddress is split into three comma-separated parts, compared below as
			' slide ID, slide index and slide title. A title containing a comma gives more
			' than three parts, and an empty SubAddress gives one; both are scored C by the
			' length check.
			osShapeText = presentation.Slides(1).Hyperlinks(1).SubAddress.Split(","c)


			'--------------------------------------------
			' L'utilisateur a modifié la propriété du lien
			'--------------------------------------------
			If osShapeText.Length <> 3 Then
				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_C")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' And binds tighter than Or, so this passes when the three parts are -1, -1 and
			' LAST together, or when any single part matches slide 5: its SlideID, the index
			' 5, or the Var_TextSlide5 title. Example: "257,5,Titre" passes on the index
			' alone. Or and And do not short-circuit, so Slides(5) is always read here;
			' PreTest checks the slide count with SlidesOk(…, 5) before Test runs.
			If Not (osShapeText(0) = "-1" And osShapeText(1) = "-1" And osShapeText(2) = "LAST" Or
					osShapeText(0) = presentation.Slides(5).SlideID.ToString Or
					osShapeText(1) = "5" Or
					osShapeText(2) = resources.GetStringValue("Var_TextSlide5")) Then

				result.Score = 0
				result.Message = resources.GetStringValue("Html_Response_C")

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

#End Region
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

			Else
				' Score 100 is reached only when every check above has passed.
				result.Score = 100
				result.Message = resources.HtmlWellDone
			End If


		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "Test")

#End Region
			Throw

		Catch ex As Exception

			Dim olEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_Test_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "Test")

#End Region
			Throw olEx

		Finally
			'A la fin de la procédure : on libère les pointeurs
			'-------------------------------------------------
			olTag = Nothing
			' Runs on every exit, including the early scoring returns and thrown exceptions.
			olShapeState = Nothing
			osJalralorShape = Nothing

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

#End Region
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary> 
	''' Tache réalisées après le test 
	''' </summary> 
	''' <remarks> 
	''' 1 - Tache commune et restitution des paramètres. <br/> 
	''' 2 - Fermeture des fichiers et nettoyage des dossiers. <br/> 
	''' 3 - Appel de la tâche TestComplete de la classe mère. <br/> 
	''' </remarks> 
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

#Region "[Trace]"

		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

#End Region

		Try

			'----------------------------------------
			' Tache commune qui débute la fin de classe en ayant vérifié l'ouverture du soft à travers resources.Winname (nom de la fenêtre application)
			'------------------------------------------
			Dim olNotClosedDialogBoxes As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(resources)

			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

				' With ExitTestCompleteWithError the files in the component and template
				' folders are deleted first. In every non-Ok case application settings are
				' then restored before returning, also when that deletion itself fails.
				If olNotClosedDialogBoxes.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

					'----------------------------------------------------------------
					' Suppressions de tous les fichiers
					'----------------------------------------------------------------
					Dim Test As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
					If Test.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

						My.Component.TestComplete.RestoreParamApplication(userParameters)
#Region "[Trace]"

						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region

						Return Test
					End If

				End If

				'----------------------------------------------------------------
				' Restitution des paramètres d'origine
				'----------------------------------------------------------------
				My.Component.TestComplete.RestoreParamApplication(userParameters)

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region

				Return olNotClosedDialogBoxes

			End If

			' Presentation settings are restored while the working file is still open, before
			' CloseWorkingFile.
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			'---------------------------------------------------------
			'Fermeture de la présentation de travail

			My.Component.TestComplete.CloseWorkingFile(resources, 1)

			'------------------------------------------------------
			'Fermeture de toutes les autres présentations
			'------------------------------------------------------
			olNotClosedDialogBoxes = My.Component.TestComplete.CloseOtherFiles(resources)

			' A failure to close other files returns before application settings are restored
			' and before the folders are cleared.
			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region

				Return olNotClosedDialogBoxes

			End If

			'------------------------------------------------------
			'Restitution du paramétrage de l'application
			'------------------------------------------------------
			My.Component.TestComplete.RestoreParamApplication(userParameters)


			' Fermeture des fichiers resources.JALRALOR_folders
			olNotClosedDialogBoxes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region

				Return olNotClosedDialogBoxes

			End If

			'-----------------------------
			' Quitte l'application si elle avait été ouverte pour une VP
			'-----------------------------
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			olNotClosedDialogBoxes = My.Component.TestComplete.FinalTasks(resources, Paths)
			If olNotClosedDialogBoxes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "[Trace]"

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region

				Return olNotClosedDialogBoxes

			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region
			Throw

		Catch ex As Exception

			Dim olEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

			olEx.ErrorNumber = enuExceptionNumber.AU2x6416_TestComplete_Error

			Trace.TraceError("Error : " & olEx.ToString)

#Region "[Trace]"

			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region
			Throw olEx

		Finally
			'A la fin de la procédure : on libère les pointeurs
			'--------------------------------------------------

			presentation = Nothing
			' Cleared on every exit, errors included, so a later run starts with no
			' presentation and no shape state.
			returnShapeState = Nothing

		End Try

#Region "[Trace]"

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

#End Region
		Return MyBase.TestComplete

	End Function

End Class
