' Runs one PowerPoint exercise through the plugin lifecycle. PreInit checks that PowerPoint is
' installed and has no open dialog, then saves the user's application settings. Init copies a
' source presentation into the working folder and opens it. InitComplete tags slide 4, tags the
' layouts used by slides 1 and 4, and saves the file. PreTest re-checks the open presentation
' before Test scores the graphs on slide 4, and TestComplete restores the settings and closes the
' files. The presentation and userParameters fields carry state from phase to phase, so the phases
' must run in this order, and each gate stops its phase at the first non-Ok ReadyState.
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Friend Class AU2x6401
	Inherits AssignedUnitModel
	'============================================================================='
	' Interfaces			                                                          '
	'============================================================================='

	'============================================================================='
	' Evènements                                                                  '
	'============================================================================='

	'=============================================================================='
	' Constantes                                                                  '
	'==============================================================================


	'=============================================================================='
	' Variables module                                                            '
	'==============================================================================
	'603194 Slide Count
	Private iShapeCount As Integer = 0

	'603194 User Parameters
	Dim userParameters As UserParameters

	'603194 Presentation
	Dim presentation As Presentation = Nothing

	'==============================================================================
	' Méthodes ciblées                                                            '
	'==============================================================================

	'=============================================================================='
	' Propriétés                                                                   '
	'==============================================================================

	Public Overrides ReadOnly Property Guid As Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Reads and writes the inherited pioPaths field and shadows the base Paths member, so every
	''' phase in this class works on the same Paths object.
	''' </summary>
	Protected Shadows Property Paths As Paths
		Get
			Return pioPaths
		End Get
		Set(value As Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Error numbers for wrapped exceptions, one per lifecycle phase, in phase order. They are set
	''' only when a non-WindowsApplicationException is caught. A WindowsApplicationException raised
	''' by a helper is rethrown as it is and keeps its own number.
	''' </summary>
	Friend Enum enuExceptionNumber

		AU2x6401_PreInit_Error = 22492794
		AU2x6401_Init_Error = 22492795
		AU2x6401_InitComplete_Error = 22492796
		AU2x6401_PreTest_Error = 22492797
		AU2x6401_Test_Error = 22492798
		AU2x6401_TestComplete_Error = 22492799

	End Enum

	'==============================================================================
	'Methodes de suivi                                                            '
	'Cette partie contient les méthodes "standard" du cycle de vie dynamique.     '
	'Il convient de ne pas en toucher                                             '
	'==============================================================================

	'------------------------------------------------------------------------------
	' Nom : PreInit()
	' Type : Standard 
	' Spec : Référence Spec 400 603194
	'------------------------------------------------------------------------------
	Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try

			'Check if MSOPowerpoint is installed
			vReturnValue = My.Component.PreInit.isApplicationInstalled(Resources)
			' Each gate returns its non-Ok ReadyState straight to the caller after closing the
			' trace, so the later steps never run. For example, a failed install check never
			' reaches SaveParamApplication, and userParameters then stays unset for Init and
			' TestComplete.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return vReturnValue
			End If

			'Check if there is dialogbox in application
			vReturnValue = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return vReturnValue
			End If

			'As the result of the previous function is true do the commontasks
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

			'Save the user parameters
			userParameters = My.Component.PreInit.SaveParamApplication(Resources)

			' Tâches devant être exécutées en fin de procédure de pré-initialisation
			vReturnValue = My.Component.PreInit.FinalTasks(Resources)
			' FinalTasks is the last gate. Only an Ok result lets control fall through to the base
			' PreInit.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return vReturnValue
			End If

		Catch ex As WindowsApplicationException
			' The trace is closed before the rethrow so that every DebutTrace has a matching
			' FinTrace, even on failure.
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			' Any other failure is wrapped with the class name and the PreInit code, written to
			' the trace log, and then thrown, so the caller receives a
			' WindowsApplicationException.
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_PreInit_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw oExcept
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

		' Once every gate has passed, the base implementation supplies the success state.
		Return MyBase.PreInit
	End Function

	'------------------------------------------------------------------------------
	' Nom : Init()
	' Type : Standard 
	' Spec : 
	'------------------------------------------------------------------------------
	Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim directoryInfo As FileInfos
		Dim folderInfos As FolderInfos
		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
		Try
			'Common tasks
			vReturnValue = My.Component.Init.CommonTasks(Resources, Paths)
			' Init stops here, before any file is copied, if the shared common tasks fail.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return vReturnValue
			End If

			'603194 GET FOLDERINFOS 
			folderInfos = New FolderInfos()
			' Paths(Resources) applies the default indexed member of Paths to find the destination
			' folder. TestComplete passes the same expression to CloseAllFilesInJalralorFolders,
			' so the copied file lands in the folder that cleanup scans.
			folderInfos.SourceFolder = Paths.SourceFilePath
			folderInfos.DestinationFolder = Paths(Resources)

			' One source and destination name pair is read from the resources. The destination
			' name must be the same one used below to open the working file and in
			' PreTest.GetPresentation.
			directoryInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folderInfos.FileInfosList.Add(directoryInfo)

			'603194 COPY SOURCE FILE
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

			'603194 ACTIVATE APPLICATION
			My.Component.ApplicationManager.Application.Activate()

			'603194 OPEN WORK FILE
			presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			'603194 WINDOWSTATE ON "MAXIMIZED"
			If presentation IsNot Nothing Then
				' The window is maximized only when Open returned a presentation.
				' SaveParamPresentation and FinalTasks still run either way.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			End If

			'603194 SAVE PARAMETERS PRESENTATION
			My.Component.Init.SaveParamPresentation(userParameters)

			'Final tasks
			My.Component.Init.FinalTasks(Resources, Paths, userParameters)

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_Init_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw oExcept
		Finally
			' Finally clears these locals on every exit path, including exceptions.
			folderInfos = Nothing
			directoryInfo = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init
	End Function

	''' ------------------------------------------------------------------------------
	''' Nom : InitComplete()
	''' Type : Standard 
	''' ------------------------------------------------------------------------------
	Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' Both helpers live only for this call and are released in Finally.
		Dim oTag As New Tag()
		Dim oCommon As New Tools.Common()

		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		' Slides(1) and Slides(4) index PowerPoint's 1-based Slides collection, so the working
		' file needs at least four slides. The slide master layouts that match the CustomLayout
		' names of those two slides are tagged as well. The FileSave command then writes all tags
		' to disk before FinalTasks runs.
		Try
			'Common tasks
			My.Component.InitComplete.CommonTasks(presentation)

			'Active slide
			My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)

			'Tag shapes slide
			My.Component.InitComplete.TagShapes(presentation, 4, False)

			'603194 TAG SHAPES SLIDE 1
			iShapeCount = oTag.TagDesignSM(presentation, 0)

			'603194 TAG SHAPES DESIGNSM
			oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

			'603194 TAG SHAPES DESIGNSM
			oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(presentation.Slides(4).CustomLayout.Name, presentation, 1))

			'603194 SAVE FILE
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			'Final tasks
			vReturnValue = My.Component.InitComplete.FinalTasks(Resources, Paths)
			' Only FinalTasks is checked in this phase. A non-Ok state returns before the base
			' InitComplete.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return vReturnValue
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_InitComplete_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw oExcept
		Finally
			oTag = Nothing
			oCommon = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete
	End Function

	'------------------------------------------------------------------------------
	' Nom : PreTest()
	' Type : Standard 
	' Spec : Document Specs 400 603194 PRETEST
	' Spec: Document Specs 400 603194 PRETEST_308_15i.docx (A revoir...)
	'------------------------------------------------------------------------------
	Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
		' The checks below run in order against the presentation field, and each one returns its
		' own non-Ok state.
		Try

			' Tâches communes
			vReturnValue = My.Component.PreTest.CommonTasks(Resources)
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			' Activer l'application de l'UA
			My.Component.ApplicationManager.Activate(False)

			' Récupérer la présentation
			vReturnValue = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
			' GetPresentation is given the presentation field and the same destination file name
			' that Init opened. The checks that follow act on that field.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			' SpecS400 603194 Step 1.2: Active the presentation
			vReturnValue = My.Component.PreTest.IsPresentationActive(Resources, presentation)
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			'Step 1.3 Check ActiveDocument TAG OK
			vReturnValue = My.Component.PreTest.TagOk(Resources, presentation)
			' Checks the tag state that InitComplete wrote before saving the file.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			' SpecS400 603194 Step 1.4.2: Check the  slides count
			vReturnValue = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
			' SlidesOk is passed 5 as the slide count to check.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			' SpecS400 603194 Step 1.2: Check the New Shape added
			vReturnValue = My.Component.PreTest.NewShapeInMask(Resources, 1, presentation, 4, 0, 0)
			' NewShapeInMask is pointed at slide 4, the same slide that InitComplete tagged and
			' that Test inspects.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

			'Final Tasks
			vReturnValue = My.Component.PreTest.FinalTasks(Resources)
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return vReturnValue
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_PreTest_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw oExcept
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
		' Returns the base PreTest success state after all six gates have passed.
		Return MyBase.PreTest
	End Function

	'------------------------------------------------------------------------------
	' Nom : Test()
	' Type : Standard 
	' Spec : S400 Specs 603194
	'------------------------------------------------------------------------------
	Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oCommon As New Tools.Common()
		Dim hasNoTagged = False
		Dim graphs As List(Of Tools.Common.GraphResult) = Nothing
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
		' result is replaced before the Try, so the caller always holds a fresh Result, even when
		' an exception escapes.
		result = New Result()

		' GetGraphCount collects the graphs found on slide 4. The verdict goes into result, while
		' the ReadyState is Ok for every scoring outcome, so a wrong answer never counts as a
		' phase failure.
		Try
			'603194 GET GRAPH COUNT 
			graphs = oCommon.GetGraphCount(presentation, 4)

			' If no graph, then return ScorTest = 0 (E)
			If graphs.Count = 0 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' If more than one graph, then return ScorTest = 0 (A)
			If graphs.Count > 1 Then
				' Two or more graphs score 0 with Response_B, whatever their tags.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Si pas de tag, alors retourner ScorTest = 0
			For Each graph In graphs
				' The loop stops at the first graph whose IsTag is False. Because the checks above
				' leave exactly one graph, hasNoTagged is True only when that single graph is
				' untagged.
				If Not graph.IsTag Then
					hasNoTagged = True
					Exit For
				End If
			Next

			' If no Tag, then return ScorTest = 0 (A)
			If Not hasNoTagged Then
				' Worked cases: one graph with IsTag True scores 0 with Response_A, the same
				' message as having no graph, while one graph with IsTag False falls through to
				' 100.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'603194 SCORE 100
			result.Score = 100
			' A score of 100 with the well-done message is reached only with exactly one untagged
			' graph on slide 4.
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_Test_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oExcept
		Finally
			' The helper and the graph list are released on every exit, including the early
			' scoring returns.
			oCommon = Nothing
			graphs = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		' Test ends with an explicit Ok state instead of calling the base Test.
		Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	'------------------------------------------------------------------------------
	' Nom : TestComplete()
	' Type : Standard 
	' Spec : 
	'------------------------------------------------------------------------------
	Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim vReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			' Tâches communes
			vReturnValue = My.Component.TestComplete.CommonTasks(Resources)
			' When CommonTasks is not Ok, the application settings are restored before its state
			' is returned. A None state first tries to close all files in the destination and
			' template folders. If that cleanup also fails, the cleanup's state is returned
			' instead, with the settings still restored.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If vReturnValue.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim vReturnCloseAllFiles As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
					vReturnCloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If vReturnCloseAllFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return vReturnCloseAllFiles
					End If
				End If
				My.Component.TestComplete.RestoreParamApplication(userParameters)
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return vReturnValue
			End If

			'603194 RESTORE PARAMETERS PRESENTATION
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			'603194 CLOSE FILE
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Closing PowerPoint Slide
			vReturnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
			' A failing CloseOtherFiles returns here, before RestoreParamApplication and the
			' folder cleanup run. The presentation settings have already been restored and the
			' working file closed.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return vReturnValue
			End If

			'603194 RESTORE PARAMETERS APPLICATION
			My.Component.TestComplete.RestoreParamApplication(userParameters)

			'Closing PowerPoint next files
			vReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			' Folder cleanup runs only after the application settings are restored. A failure here
			' skips the hidden-process check and FinalTasks.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return vReturnValue
			End If

			'Check if there is one PowerPoint hidden process open, and stop PPT
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			' Final Tasks
			vReturnValue = My.Component.TestComplete.FinalTasks(Resources, Paths)
			' FinalTasks receives Paths and is the last step that can return a non-Ok state.
			If vReturnValue.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return vReturnValue
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			oExcept.ErrorNumber = enuExceptionNumber.AU2x6401_TestComplete_Error
			Trace.TraceError("Error : " & oExcept.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oExcept
		Finally
			' The presentation reference is dropped on every exit, including early returns and
			' exceptions, so no later call can reach the earlier presentation through this field.
			presentation = Nothing
		End Try
		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' Returns the base TestComplete success state once every close and restore step has
		' succeeded.
		Return MyBase.TestComplete
	End Function


End Class
