' Grades a PowerPoint exercise. It copies a source presentation into a working folder, opens it
' and tags its shapes and slide master layouts. It then checks that slide numbers show on every
' slide except the first and that no text box matching Tag.CheckTag sits on any slide. The host
' calls the phases in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. State
' passes between phases through the fields: user parameters saved in PreInit are restored in
' TestComplete, the presentation opened in Init is used until TestComplete clears it, and tag
' counts taken in InitComplete are compared in PreTest. Every phase returns early with the first
' non-Ok ReadyState from a helper, rethrows WindowsApplicationException unchanged and wraps any
' other exception with a phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.HtmlTemplates
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My

Friend Class AU2x8502
	Inherits AssignedUnitModel

	''' <summary>
	''' Error numbers set on the wrapped WindowsApplicationException, one per phase or helper, so a
	''' caller can tell from ErrorNumber alone where a failure arose; the values run consecutively
	''' from preinit to textbox.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU2x8502_preinit_error = 74531931
		AU2x8502_init_error = 74531932
		AU2x8502_initcomplete_error = 74531933
		AU2x8502_pretest_error = 74531934
		AU2x8502_test_error = 74531935
		AU2x8502_testcomplete_error = 74531936
		AU2x8502_areanok_error = 74531937
		AU2x8502_textbox_error = 74531938
	End Enum

	''' <summary>
	''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
	''' FinalTasks in Init and to the Restore calls in TestComplete; it stays Nothing if PreInit
	''' returns before saving.
	''' </summary>
	Dim userParameters As Tools.UserParameters
	''' <summary>
	''' Value returned by TagDesignSM in InitComplete; PreTest hands it to both IsSlideMasterOK
	''' calls as the reference count for the slide master.
	''' </summary>
	Dim shapeCount As Integer
	''' <summary>
	''' Handed to both IsSlideMasterOK calls in PreTest together with the stored tag counts.
	''' </summary>
	Dim customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
	''' <summary>
	''' Count returned when InitComplete tags custom layout 1 of the first design; PreTest checks
	''' layout 1 against it.
	''' </summary>
	Dim layout1TagCount As Integer
	''' <summary>
	''' Same as layout1TagCount but for custom layout 2; PreTest checks layout 2 against it.
	''' </summary>
	Dim layout2TagCount As Integer
	''' <summary>
	''' Working presentation opened in Init, read by InitComplete, PreTest and Test, and set to
	''' Nothing in TestComplete's Finally block on every exit.
	''' </summary>
	Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			' A new Guid is parsed from the same constant string on each call, so every instance
			' reports the same identifier.
			Return New Guid("828f9746-17b0-40a3-b7a3-8e1e11e54bc5")
		End Get
	End Property


	''' <summary>
	''' Shadows the base property and reads and writes pioPaths directly; Me.Paths(Me.Resources)
	''' elsewhere indexes the returned object with the resources to get the working folder.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Runs the readiness checks in a fixed order: application installed, no dialog box open,
	''' common tasks, saving the user parameters, final tasks. The first non-Ok state is returned as
	''' it is, and the base PreInit runs only when every check passes.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'******************************************************
			'*********Instruction standard de prise de trace*******
			'******************************************************

			'**************************
			'___Control applicatif___
			'**************************
			Dim r As Client.Plugin.Base.AssignedUnit.ReadyState
			' Checked first, because the later steps drive the application and would fail if it
			' were missing.
			r = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return r
			End If

			' A dialog box left open would block the automation in the steps that follow, so
			' PreInit stops here and returns that state.
			r = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return r
			End If

			'***********************************************************************
			'_____Exécution des tâches communes de la phase PRE-INIT (obligatoires)_
			'***********************************************************************
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

			'******************************************************
			'_____Tâches spécifiques au point de vérification_______
			'******************************************************

			'*************************************************************
			'________________Enregistre les paramètres________________
			'*************************************************************
			userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

			'***********************************************************************
			'_____Exécution des tâches communes de la phase PRE-INIT (obligatoires)_
			'***********************************************************************
			r = My.Component.PreInit.FinalTasks(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return r
			End If

			'*************************************************************
			'___Instructions de gestion d'erreurs obligatoires_______
			'*************************************************************
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			' A bare Throw keeps the original stack trace and ErrorNumber of exceptions that a
			' helper has already wrapped.
			Throw
		Catch ex As Exception
			' Any other exception is wrapped once, tagged with the preinit number and traced
			' before it is thrown, so the caller always receives a WindowsApplicationException.
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_preinit_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw newException
		End Try

		'***************************************************
		'*********Instructions standard de sortie de trace**
		'***************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when no check returned early and nothing was thrown.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Prepares the working copy: common tasks, copy File_SourceName_1 from the source folder to
	''' the working folder under File_DestinationName_1, activate the application, open the copy,
	''' maximise its window, then save the presentation parameters using the userParameters from
	''' PreInit.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		'******************************************************
		'*********Instruction standard de prise de trace*******
		'******************************************************

		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
		' Declared outside the Try block so the Finally block can clear it on every exit.
		Dim fileInfo As Client.Plugin.Base.Component.FileInfos
		Try

			'***********************************************************
			'_____Exécution des tâches communes de la phase INIT_______
			'***********************************************************
			Dim r As Client.Plugin.Base.AssignedUnit.ReadyState
			r = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return r
			End If

			'************************************************************
			'______________Copie des fichiers_____________________
			'************************************************************
			Dim fileInfos As Client.Plugin.Base.Component.FolderInfos

			' Source is Paths.SourceFilePath and destination is the working folder given by
			' Paths(Resources); PreTest and TestComplete later look for the file in that same
			' folder.
			fileInfos = New Client.Plugin.Base.Component.FolderInfos
			fileInfos.SourceFolder = Me.Paths.SourceFilePath
			fileInfos.DestinationFolder = Me.Paths(Me.Resources)

			fileInfo = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
																  Me.Resources.GetStringValue("File_DestinationName_1"))
			fileInfos.FileInfosList.Add(fileInfo)
			Client.Plugin.Base.Component.FileSystem.FileCopy(fileInfos, False)

			'************************************************************
			'_______________Ouverture des fichiers_____________________
			'************************************************************

			'_____Activate l'application à l'initialisation du point_____
			My.Component.ApplicationManager.Application.Activate()

			' Receives the resource key, not the resolved file name; PreTest's GetPresentation
			' receives the resolved name instead.
			presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

			'*************************************************************************
			'______________Maximisation de la fenêtre______________________
			'*************************************************************************
			If Not presentation Is Nothing Then
				' ActiveWindow is only touched once a presentation has been returned, because
				' without an open presentation there may be no active window to maximise.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			' Depends on userParameters from PreInit, so Init must never run on an instance whose
			' PreInit was skipped.
			My.Component.Init.SaveParamPresentation(userParameters)

			' Closes the Init phase; its state is not checked here, so Init falls through to the
			' base Init afterwards.
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			' Message text is shared with InitComplete; only ErrorNumber tells the two phases
			' apart.
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_init_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw newException
		Finally
			'___Dispose des objets___	   
			fileInfo = Nothing
		End Try
		'***************************************************
		'*********Instructions standard de sortie de trace**
		'***************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Tags the freshly opened presentation and records the counts PreTest compares against.
	''' presentation must be set by Init: if it is Nothing, presentation.Slides throws and the error
	''' surfaces as AU2x8502_initcomplete_error.
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objTag As New Tag
		'******************************************************
		'*********Instruction standard de prise de trace*******
		'******************************************************
		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		'*************************************************************
		'*____Tâches spécifiques au point de vérification
		'*************************************************************
		Try

			My.Component.InitComplete.CommonTasks(presentation)

			'*************************************************************
			'*_____Tag des shapes pour d'accueil et de fin*____
			'*************************************************************
			Dim i As Integer
			' Tags each slide in turn, indices 1 to Count; for a three-slide file TagShapes runs
			' for slides 1, 2 and 3.
			For i = 1 To presentation.Slides.Count
				My.Component.InitComplete.TagShapes(presentation, i, False)
			Next

			' Met le slide actif à 1
			My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

			' The returned count is kept for PreTest's slide master checks.
			shapeCount = objTag.TagDesignSM(presentation, 0)

			' Design 1's slide master must have at least two custom layouts, since Item(2) on the
			' next call would otherwise throw and be wrapped as an initcomplete error.
			layout1TagCount = objTag.TagSlideMasterLayout(presentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(1))

			layout2TagCount = objTag.TagSlideMasterLayout(presentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(2))

			' Saves through the Office FileSave command, which acts on the active presentation, so
			' the tags just set are stored in the working file.
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			'***********************************************************
			'_____Exécution des tâches communes de la phase INIT-COMPLETE___
			'***********************************************************
			Dim r As Client.Plugin.Base.AssignedUnit.ReadyState
			' Only this final state is checked in the phase; the tagging calls above report
			' problems by throwing.
			r = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return r
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_initcomplete_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw newException
		Finally
			'___Dispose des objets___			   
			objTag = Nothing
		End Try
		'************************************************************
		'*********Instruction standard de sortie de trace**
		'************************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()

	End Function

	''' <summary>
	''' Checks that the working presentation is still in a state that can be graded, in this order:
	''' common cleanup, file present, file active, tags intact, slides intact, then slide master
	''' layouts 1 and 2. Each check stops the phase at its first non-Ok state.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		'******************************************************
		'*********Instruction standard de prise de trace*******
		'******************************************************
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try

			'***********************************************************************
			'_____Exécution des tâches communes de la phase PRE-TEST
			'*****Fermeture des dialogs ouverts, désactivation du saveprompt, 
			'*****sauvegarde de la config utilisateur...en cas d'erreurs précedentes 
			'*****pour éviter une erreur en prétest_____
			'***********************************************************************
			Dim r As Client.Plugin.Base.AssignedUnit.ReadyState
			' Per the block above, this clears leftovers such as open dialog boxes from earlier
			' runs before any check touches the presentation.
			r = My.Component.PreTest.CommonTasks(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'*****************************************
			'_version classique : application activée_____
			'*****************************************
			My.Component.ApplicationManager.Activate(False)

			'******************************************************
			'_____Test de la présence du fichier Presentation_____________
			'******************************************************
			r = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation,
												Me.Resources.GetStringValue("File_DestinationName_1"))
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If
			'******************************************************
			'_____Test de l'activité du fichier Presentation________
			'******************************************************
			r = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'*********************************
			'_____Tagguage des slides_______
			'**********************************
			r = My.Component.PreTest.TagOk(Me.Resources, presentation)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'*********************************
			'_____Intégrité des slides_______
			'**********************************
			r = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'if not object coppied or clone in powerpoint 2000, must be object deleted
			r = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 1, customLayout, layout1TagCount, 1)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			' Same check for layout 2 with layout2TagCount; the two calls differ only in layout
			' index and expected count.
			r = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 2, customLayout, layout2TagCount, 1)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'***********************************************************
			'_____Exécution des tâches communes de la phase PRE-TEST___
			'***********************************************************
			r = My.Component.PreTest.FinalTasks(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return r
			End If

			'***********************************************************
			'_____Instructions de gestion d'erreurs obligatoires_______
			'**********************************************************
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_pretest_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw newException
		End Try
		'************************************************************
		'___Instructions standard de sortie de trace______________
		'************************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Grades the presentation. result is replaced first, so the caller never sees an earlier
	''' Result. The verdict lives only in result.Score and result.Message; every graded outcome,
	''' pass or fail, returns an Ok ReadyState.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim i As Integer
		'******************************************************
		'*********Instruction standard de prise de trace*******
		'******************************************************
		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

		'***************************************************
		'_____Instructions standard d'itinialisation obligatoires______
		'***************************************************
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()
		Try
			Dim customLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts = presentation.Designs.Item(1).SlideMaster.CustomLayouts

			'                ________________________________________
			'                _____Remplissage des blocs____
			'                ________________________________________


			If TextBox(presentation) = True Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Starts at slide 2, so a one-slide presentation skips this loop and only the slide 1
			' check below applies.
			For i = 2 To presentation.Slides.Count
				With presentation.Slides.Item(i).HeadersFooters.SlideNumber
					' Only an exact msoFalse fails; for example, with four slides and the number
					' hidden on slide 3, the loop stops at i = 3 with Html_Response_SRF.
					If .Visible = MsoTriState.msoFalse Then
						result.Score = 0
						result.Message = Resources.GetStringValue("Html_Response_SRF")
						Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
						Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
					End If
				End With
			Next i

			' Slide 1 must not show its number: with every later slide numbered but slide 1 at
			' msoTrue the answer is Html_Response_C, and with slide 1 hidden the score is 100.
			With presentation.Slides.Item(1).HeadersFooters.SlideNumber
				If .Visible = MsoTriState.msoTrue Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			End With
			' Reached only when no check above returned early.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_test_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw newException
		Finally
			'___Dispose des objets___	   
		End Try
		'***************************************************
		'*********Instructions standard de sortie de trace**
		'***************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function


	''' <summary>
	''' Restores the environment after grading: presentation parameters, working file, other files,
	''' application parameters, files left in the working and template folders, the application if a
	''' presentation was used, then final cleanup.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		'******************************************************
		'*********Instruction standard de prise de trace*******
		'******************************************************
		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			Dim r As Client.Plugin.Base.AssignedUnit.ReadyState
			' A non-Ok state here skips all the closing steps below except the ones in this
			' branch.
			r = My.Component.TestComplete.CommonTasks(Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' The prerequisites-not-ready case closes the files first. If that close
				' fails, the method restores the application parameters and returns its state.
				' On every other non-READY path, only application parameters are restored before
				' returning.
				If r.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeState
					End If
				End If

				My.Component.TestComplete.RestoreParamApplication(userParameters)
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return r
			End If

			' Presentation-level parameters are restored while the working file is still open,
			' before CloseWorkingFile.
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			'***************************************************************
			'_______Fermeture du(des) fichier(s) de travail___________________ 
			'***************************************************************
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			' Fermeture des autres fichiers
			r = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return r
			End If

			'***************************************************************
			'_____________________________Restore paramapli__________________ 
			'***************************************************************
			My.Component.TestComplete.RestoreParamApplication(userParameters)

			'______________________________________________________________________________________________
			'______________________________________________________________________________________________
			'_____Appel de la procédure de fermeture des fichier ouverts dans le répertoire template_______
			'______________________________________________________________________________________________
			'______________________________________________________________________________________________
			r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return r
			End If

			If Not presentation Is Nothing Then
				' Skipped when no presentation was held, which is the case if Init never opened
				' one.
				My.Component.TestComplete.QuitAppForHiddenPresentation()
			End If

			'*************************************************************************
			'_____Efface le fichier et le dossier SAVE_PREF_PATH de %temp%/UserParam_______
			'*************************************************************************
			r = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If r.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return r
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_testcomplete_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw newException
		Finally
			' Runs on every exit, including early returns and exceptions, so InitComplete, PreTest
			' and Test need a fresh Init before they can run again on this instance.
			presentation = Nothing
		End Try
		'***************************************************
		'*********Instructions standard de sortie de trace**
		'***************************************************
		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function

	''' <summary>
	''' Scans the shapes of one custom layout and returns True at the first whose "Identite" tag
	''' equals tag, or False if none match or the layout has no shapes.
	''' </summary>
	Private Shadows Function AreaNOK(ByVal customLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts, ByVal customLayoutIndex As Integer, ByVal tag As String) As Boolean
		Tracehelp.DebutTrace(Me.GetType.ToString, "AreaNOK")
		Dim i As Integer
		Try
			' Walks from the last shape down to 1; the order only decides which match is found
			' first, not the Boolean result.
			For i = customLayouts.Item(customLayoutIndex).Shapes.Count To 1 Step -1
				If customLayouts.Item(customLayoutIndex).Shapes.Item(i).Tags.Item("Identite") = tag Then
					Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK", "True")
					Return True
				End If
			Next i
			Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK", "False")
			Return False
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction AreaNOK du point : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_areanok_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK")
			Throw newException
		End Try
	End Function

	' Cette fonction vérifie si on trouve une TEXTBOX_TYPE sur le slide.
	Private Shadows Function TextBox(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
		Dim i As Integer
		Dim x As Integer
		Dim objTag As New Tag
		Tracehelp.DebutTrace(Me.GetType.ToString, "TextBox")

		Try

			For i = 1 To presentation.Slides.Count
				For x = 1 To presentation.Slides.Item(i).Shapes.Count
					' And rather than AndAlso evaluates both sides, so CheckTag runs on every
					' shape, including shapes that are not text boxes.
					If objTag.CheckTag(presentation.Slides.Item(i).Shapes.Item(x), "") = True And
					   presentation.Slides.Item(i).Shapes.Item(x).Type = MsoShapeType.msoTextBox Then
						Tracehelp.FinTrace(Me.GetType.ToString, "TextBox", "True")
						Return True
					End If
				Next
			Next

			Tracehelp.FinTrace(Me.GetType.ToString, "TextBox", "False")
			Return False
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TextBox")
			Throw
		Catch ex As Exception
			Dim newException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextBox du point : " & Me.GetType.ToString, ex)
			newException.ErrorNumber = enuExceptionNumber.AU2x8502_textbox_error
			Trace.TraceError("Error : " & newException.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "TextBox")
			Throw newException
		Finally
			' Cleared in Finally so the reference is dropped both after a normal return and after
			' a thrown exception.
			objTag = Nothing
		End Try
	End Function

End Class
