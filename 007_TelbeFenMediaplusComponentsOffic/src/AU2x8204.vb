' Grades one PowerPoint exercise by running a fixed sequence of phase overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, with the private CheckLayout helper called from
' PreTest. PreInit saves the application settings into userParameters. Init copies the source file
' into the working folder and opens that copy into the presentation field. InitComplete records
' baseline values from slide 3 and the slide master, which PreTest then compares against the
' edited file before Test scores the font sizes in the tagged shape. TestComplete restores the
' saved settings, closes the files the exercise used and clears the shared fields, so the phases
' depend on running in this order.
Imports Microsoft.Office.Interop.PowerPoint
Imports Component = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Forms = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Plugin = TelbeFen.Mediaplus.Client.Plugin.Base
Imports Tracehelp = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp
Imports WindowsApplicationException = TelbeFen.Common.Exceptions.WindowsApplicationException

Class AU2x8204
	Inherits AssignedUnitModel

#Region " Enumerations "

	''' <summary>
	''' Error numbers set on the WindowsApplicationException that each phase raises when it wraps an
	''' unexpected exception, one consecutive value per phase plus one for CheckLayout.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU2x8204_preinit_error = 74531588
		AU2x8204_init_error = 74531589
		AU2x8204_initcomplete_error = 74531590
		AU2x8204_pretest_error = 74531591
		AU2x8204_test_error = 74531592
		AU2x8204_testcomplete_error = 74531593
		AU2x8204_checklayout_error = 74531594
	End Enum

#End Region

#Region "Champs privés"
	''' <summary>
	''' Set by PreInit from the application's current settings, extended in InitComplete with
	''' NumberParagraph and Theme, checked in PreTest and used to restore settings in TestComplete.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Baseline count returned by TagDesignSM in InitComplete; PreTest passes it with shapeLayout
	''' to IsSlideMasterOK.
	''' </summary>
	Private shapeCount As Integer = 0
	Private shapeLayout As Integer = 0
	''' <summary>
	''' Passed to IsSlideMasterOK in PreTest and then to CheckLayout, which reads shape 2 of this
	''' layout; TestComplete clears it.
	''' </summary>
	Private customLayout As CustomLayout = Nothing
	''' <summary>
	''' Passed to TagShapeOk for the shape tagged "JALRALOR2" on slide 3; its ShapeIndex then
	''' selects the shape checked by IsNumberparagraphOK and graded by Test.
	''' </summary>
	Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
#End Region

#Region " Constructors "


#End Region

#Region "Champs partagés"
	''' <summary>
	''' Passed to IsWordOK in PreTest and used by Test as the word index within paragraph 3 of the
	''' graded shape.
	''' </summary>
	Private wordPosition As Integer
	''' <summary>
	''' Working copy opened in Init and shared by all later phases; TestComplete sets it to Nothing.
	''' </summary>
	Private presentation As Presentation = Nothing
#End Region

#Region " Propriétés de la classe "

	Public Overrides ReadOnly Property Guid as Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Wraps the pioPaths field; the phases pass it to the shared helpers and read SourceFilePath,
	''' WorkingFolder and TemplateFolder from it.
	''' </summary>
	Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region " Redefinition de Precheck "

	''' <summary>
	''' Each check returns its state as soon as it is not Ok, so the remaining steps run only after
	''' the application is installed and no dialog box is open. The settings captured here are what
	''' TestComplete restores.
	''' </summary>
	Public Overrides Function PreInit() As Plugin.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Try
			Dim clsReadyState As Plugin.AssignedUnit.ReadyState

			' vérifier si l'application est bien installée
			clsReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			' Each early return ends the trace before leaving, so every DebutTrace keeps a
			' matching FinTrace.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString, "PreInit") : Return clsReadyState

			clsReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return CType(clsReadyState, Plugin.AssignedUnit.ReadyState)

			'Elements common PreInit
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

			'Save Parameter of application
			userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

			'common tasks final
			clsReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return clsReadyState

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			' A WindowsApplicationException is rethrown as it is, so its error number is kept. Any
			' other exception is wrapped below with this phase's number.
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_preinit_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw exNew
		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' On success the phase returns the base class result rather than an Ok state of its own.
		Return MyBase.PreInit()
	End Function

#End Region

#Region " Redefinition de init "

	''' <summary>
	''' Copies File_SourceName_1 from the source folder into the working folder as
	''' File_DestinationName_1, opens that copy and saves the presentation settings. The student
	''' then edits the copy, so the original source file stays unchanged.
	''' </summary>
	Public Overrides Function Init() As Plugin.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
		Dim fileInfos As Plugin.Component.FileInfos
		Try
			Dim clsReadyState As Plugin.AssignedUnit.ReadyState

			'common tasks init
			clsReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "Init") : Return clsReadyState

			'Working file Copy 1
			Dim folderInfos As Plugin.Component.FolderInfos = New Plugin.Component.FolderInfos()
			' CType to String is applied to each folder value before the copy is built.
			folderInfos.SourceFolder = CType(Paths.SourceFilePath, String)
			folderInfos.DestinationFolder = CType(Paths.WorkingFolder(Me.Resources), String)

			fileInfos = New Plugin.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folderInfos.FileInfosList.Add(fileInfos)

			' The copy has to finish before openFile below, which opens the destination name in
			' the working folder.
			Plugin.Component.FileSystem.FileCopy(folderInfos, False)

			'open working file
			My.Component.ApplicationManager.Application.Activate()
			' open working file
			presentation = CType(My.Component.Init.openFile("File_DestinationName_1", Resources, Paths), Presentation)
			' The window is maximised only when openFile returned a presentation; the later steps
			' run either way.
			If presentation IsNot Nothing Then
				' Maximise powerpoint on the screen
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			End If

			'Parameters presentation initialisation
			My.Component.Init.SaveParamPresentation(userParameters)

			'common tasks final
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_init_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw exNew
		Finally
			' Runs on both the success and the error paths, releasing the local file descriptor.
			fileInfos = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function

#End Region

#Region " Redefinition de initcomplete "

	''' <summary>
	''' Prepares the opened copy and records the baselines that PreTest compares against, then saves
	''' the file so those baselines match what is on disk.
	''' </summary>
	Public Overrides Function InitComplete() As Plugin.AssignedUnit.ReadyState
		Dim tag As Tools.Tag = New Tools.Tag()
		Dim common As Tools.Common = New Tools.Common()

		Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try

			'common tasks initcomplete
			My.Component.InitComplete.CommonTasks(Me.presentation)

			' Active slide
			My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

			'Desactivate shape
			My.Component.InitComplete.TagShapes(presentation, 3, False)

			' Second argument is 0. The returned count is kept in shapeCount for IsSlideMasterOK.
			shapeCount = tag.TagDesignSM(presentation, 0)
			' Resolves the master's custom layout that has the same name as slide 3's layout, with
			' 1 as the last argument, and tags it. The result is kept in shapeLayout.
			shapeLayout = tag.TagSlideMasterLayout(common.GetMasterCustomLayout(presentation.Slides.Item(3).CustomLayout.Name, presentation, 1))

			' Set Parameters
			userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(, ).Count
			' NumberParagraph is the paragraph count of shape 2 on slide 3 as first opened, and
			' Theme is the template name. PreTest passes both to its checks.
			userParameters.Theme = presentation.TemplateName
			'save
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
			'common tasks final
			Dim clsReadyState As Plugin.AssignedUnit.ReadyState

			' FinalTasks runs after the save, and a non-Ok state ends the phase with that state.
			clsReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return clsReadyState

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_initcomplete_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw exNew
		Finally
			' Runs on every exit, including the early return and the exceptions.
			tag = Nothing
			common = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

#End Region

#Region " Redefinition de pretest "

	''' <summary>
	''' Confirms that the student's file can still be graded. The checks run in a fixed order and
	''' the first non-Ok state is returned, so the later checks read only state that earlier ones
	''' have accepted.
	''' </summary>
	Public Overrides Function PreTest() As Plugin.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try
			Dim clsReadyState As Plugin.AssignedUnit.ReadyState

			' Verify running application
			clsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState
			' Activate application
			My.Component.ApplicationManager.Activate(False)

			' GetPresentation receives the presentation field and the destination file name, so it
			' can locate the working copy again before the checks that use presentation.
			clsReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString, "PreTest") : Return clsReadyState

			clsReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			'test version 
			clsReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			' Slide 3, used by the following checks, lies within the 5 passed here.
			clsReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			' Verify Theme OK
			clsReadyState = My.Component.PreTest.isFacetteTheme(Me.Resources, Me.userParameters.Theme)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			'test ok shape 2 tag='JALRALOR2'
			clsReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
			' The shape state passed to TagShapeOk above supplies the ShapeIndex read by the
			' paragraph check below and by Test.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			'verify count paragraph
			clsReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
			' The paragraph count of the tagged shape is compared with the NumberParagraph value
			' recorded in InitComplete.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			'Verify word position
			clsReadyState = My.Component.PreTest.IsWordOK(Me.Resources, presentation, 3, 2, 3, "1960", wordPosition)
			' Slide 3, shape 2 and paragraph 3 are searched for the word "1960". wordPosition is
			' the same field Test reads as the word index.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			' Verify slideMaster is presum modify
			clsReadyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
			' Compares the slide master against the baselines from InitComplete (shapeCount,
			' shapeLayout), and is passed slide numbers 3 and 5 and the customLayout field.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			' Check if font is modified in first level
			clsReadyState = CheckLayout(Resources, presentation, customLayout)
			' CheckLayout receives the same customLayout field just passed to IsSlideMasterOK.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

			clsReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return clsReadyState

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_pretest_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw exNew
		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

#End Region

#Region " Redefinition de test "

	''' <summary>
	''' Result is always replaced by a new object. Every graded outcome returns an Ok state, and the
	''' pass or fail is carried only in result.Score and result.Message.
	''' </summary>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Plugin.AssignedUnit.ReadyState
		Dim textFrame As TextFrame = Nothing
		Dim bOk As Boolean = True
		Dim range As TextRange = Nothing

		Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
		Try
			' The graded text is the shape whose index PreTest found on slide 3, not a fixed shape
			' number.
			textFrame = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame

			'Verif : Same size ?
			For i As Integer = 1 To textFrame.TextRange.Paragraphs.Count - 1 Step +1
				' Compares each paragraph with the next and stops at the first size change. With
				' one paragraph the loop does not run, so bOk stays True.
				If textFrame.TextRange.Paragraphs(i).Font.Size <> textFrame.TextRange.Paragraphs(i + 1).Font.Size Then bOk = False : Exit For
			Next i
			' Every paragraph having the same size (for example 18, 18, 18) gives score 0 with
			' message C. Sizes 18, 16, 16 differ at i = 1 and continue below.
			If bOk Then result.Score = 0 : result.Message = Me.Resources.GetStringValue("Html_Response_C") : Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C") : Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok)

			' Takes the word at wordPosition in paragraph 3, the same paragraph and position that
			' IsWordOK checked in PreTest.
			range = textFrame.TextRange.Paragraphs(3).Words(wordPosition)
			' Characters 2 to 4 are each compared with character 1, so a four-character word such
			' as "1960" must have a single size throughout; any difference gives message B.
			For i As Integer = 2 To 4 Step +1
				If range.Characters(i, 1).Font.Size <> range.Characters(1, 1).Font.Size Then result.Score = 0 : result.Message = Me.Resources.GetStringValue("Html_Response_B") : Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B") : Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Next i
			' A word still at size 16 gives message SRF. A uniform size such as 20 passes on to
			' the full score.
			If range.Font.Size() = 16 Then result.Score = 0 : result.Message = Me.Resources.GetStringValue("Html_Response_SRF") : Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF") : Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok)

			' A score of 100 is reached only when the paragraph sizes differ, the word has one
			' size and that size is not 16.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_test_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw exNew
		Finally
			textFrame = Nothing
			range = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		' Unlike the other phases, Test returns its own Ok state instead of calling the base
		' class.
		Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

#End Region


#Region " Redefinition de testcomplete "

	''' <summary>
	''' Restores the saved settings and closes the files the exercise used. The Finally block clears
	''' the shared fields on every exit, including early returns, so the phases cannot run again
	''' without a new PreInit and Init.
	''' </summary>
	Public Overrides Function TestComplete() As Plugin.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try
			Dim clsReadyState As Plugin.AssignedUnit.ReadyState

			clsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			' Any non-Ok state from CommonTasks ends the phase here after application settings
			' are restored. On ContextSave the files in the destination and template folders
			' are closed first. If that fails, the settings are restored and its state is
			' returned.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' If Context is Content, Architecture, Application
				If clsReadyState.ReadyState = Plugin.AssignedUnit.ReadyState.EnuReadyState.None Then
					' CloseAllFilesInJalralorFolders receives both the working folder and the
					' template folder, so files left open from either one are covered.
					Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If closeState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then My.Component.TestComplete.RestoreParamApplication(userParameters) : Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete") : Return closeState
				End If

				'restore state of application
				My.Component.TestComplete.RestoreParamApplication(userParameters)

				Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return clsReadyState
			End If
			' If context is PowerPoint
			' Restore parameters
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			' Close working file
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			' Close all powerpoint files in User folder
			clsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' When CloseOtherFiles is not Ok, the phase returns here before
			' RestoreParamApplication and the folder check below.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return clsReadyState

			'restore state of application
			My.Component.TestComplete.RestoreParamApplication(userParameters)

			' check if there are still opened files in the folder used !!
			clsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			' The folder check runs after the working file and the other files have been closed,
			' so it covers whatever is still open in the working and template folders.
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return clsReadyState

			' Quit application if there is only hidden presentation
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			' QuitAppForHiddenPresentation runs only after every folder check has returned Ok.
			clsReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If clsReadyState.ReadyState <> Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return clsReadyState

		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_testcomplete_error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw exNew
		Finally
			' On vide les objets pour permettre aux ramasse miettes de rapidement libérer la mémoire
			presentation = Nothing
			' These are set to Nothing even when the phase returns early or throws, because
			' Finally runs on every exit from the Try block.
			shapeStateJALRALOR2_3 = Nothing
			customLayout = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		' The base class result is returned only when every step above returned Ok.
		Return MyBase.TestComplete()
	End Function

#End Region

#Region "check if slideMaster in CustomLayout is modified"

	''' <summary>
	''' The customLayout parameter hides the field of the same name, so the field value passed in by
	''' PreTest is what gets read. The message box content is built before the check and attached to
	''' both returned states.
	''' </summary>
	Private Function CheckLayout(ByVal resources As Plugin.V1.ResourceManager, ByVal presentation As Presentation, ByVal customLayout As CustomLayout) As Plugin.AssignedUnit.ReadyState
		' Set up as a warning with a single OK button, shown when the returned state asks for a
		' dialog.
		Dim content As Forms.MessageBoxContent = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()

		Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckLayout")
		Try
			'send Message
			content.Message = resources.GetStringValue("General_Message_N")
			content.Title = resources.GetStringValue("MessageBox_Title_Warning")
			content.Buttons = System.Windows.Forms.MessageBoxButtons.OK
			content.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
			' If font size is modified return False
			If customLayout.Shapes(2).TextFrame.TextRange.paragraphs(2).Font.size <> 16 Or _
				presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Size <> 16 Or _
				customLayout.Shapes(2).TextFrame.TextRange.paragraphs(1).Font.size <> 18 Or _
				presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Size <> 18 Then
				' The four conditions are joined with Or, which does not short-circuit, so all
				' four font sizes are read even when the first already fails. Level 1 must be 18
				' and level 2 must be 16, both on layout shape 2 and on the master's body style;
				' for example a master level 1 of 20 triggers this return.
				Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "ShowDialogAndStartAgain")
				Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
			End If
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "OK")
			' The Ok state still carries the content object, but only the returned state decides
			' whether it is used.
			Return New Plugin.AssignedUnit.ReadyState(Plugin.AssignedUnit.ReadyState.EnuReadyState.Ok, content)
		Catch ex As WindowsApplicationException
			' Exception here
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
			' VB resolves enum member names without regard to case, so this refers to the
			' AU2x8204_checklayout_error member.
			exNew.ErrorNumber = enuExceptionNumber.AU2x8204_CheckLayout_Error
			Trace.TraceError("Error : " + exNew.ToString)
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
			Throw exNew
		End Try

	End Function

#End Region

End Class
