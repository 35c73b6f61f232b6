Friend Class AU2x6521
	Inherits AssignedUnitModel

#Region "Variables"
	''' <summary>
	''' Filled by SaveParamApplication in PreInit, then handed to Init's presentation-level save and
	''' FinalTasks, and to the restore calls in TestComplete. It stays Nothing if PreInit returned
	''' before reaching that call.
	''' </summary>
	Private userParameters As AssignedUnits.Tools.UserParameters
	''' <summary>
	''' Set in Init from Presentations.Open and read by InitComplete, PreTest and Test.
	''' TestComplete's Finally sets it to Nothing on every exit path, so the phases that use it need
	''' Init to run again.
	''' </summary>
	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
	''' <summary>
	''' Passed to HasNumberAnimationsVisible in PreTest. The restore blocks in PreTest and Test call
	''' Select on it only when isTabAnimationSelected is True.
	''' </summary>
	Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
	''' <summary>
	''' Set to True only when HasNumberAnimationsVisible returns True, and never set back to False
	''' in this class. Once it is True, every later restore block in Test and PreTest acts on it.
	''' </summary>
	Private isInitialViewModified As Boolean = False
	''' <summary>
	''' Value written back to the Custom Animation command bar's Visible property whenever the view
	''' is restored.
	''' </summary>
	Private isAnimationPaneVisible As Boolean = False
	''' <summary>
	''' When True, the restore re-selects tabAnimation through UI Automation's SelectionItemPattern.
	''' </summary>
	Private isTabAnimationSelected As Boolean = False
#End Region

#Region "Propriétés publiques overridables"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Dim guidValue As System.Guid
			Return guidValue
		End Get
	End Property
#End Region

#Region "Propriétés protégées"
	''' <summary>
	''' Shadows the base member with the PowerPoint-specific Paths type and stores it in the
	''' inherited pioPaths field. The workspace folder, working file, template folder and source
	''' path are all read through it.
	''' </summary>
	Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
			Me.pioPaths = value
		End Set
	End Property
#End Region

#Region "Méthodes publiques overridables"

	''' <summary>
	''' Runs its checks in a fixed order: application installed, then no dialog box open, then the
	''' final tasks. It returns the first ReadyState that is not Ok, unchanged. Between the checks
	''' it runs the common tasks and saves the application parameters. MyBase.PreInit is reached
	''' only when every check returned Ok.
	''' </summary>
	Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), _
												"PreInit")

		'PreInit dans la class Helpers.Tools.Cmds
		'Affectation des variables propres au unit d'assignement.
		Dim prealable As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Try
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.isApplicationInstalled( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
													   "PreInit")
				Return prealable
			End If

			' Runs only after the installation check passed, so a missing application is reported
			' before an open dialog box.
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
													   "PreInit")
				Return prealable
			End If

			' Nothing is read from this call, so any failure inside it surfaces only as an
			' exception caught below.
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

			' Must succeed before Init and TestComplete run, because both read userParameters.
			userParameters = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.SaveParamApplication( _
			Me.Resources)

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.FinalTasks( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
													   "PreInit")
				Return prealable
			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			' Exceptions already of the project's type are rethrown as they are, which keeps the
			' innermost error number intact.
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "PreInit")
			Throw
		Catch ex As Exception
			' Any other exception is wrapped so the caller sees PreInit's own error number, and
			' the full chain is logged before the throw.
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_PreInit_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "PreInit")
			Throw ex2
		End Try
		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
											   "PreInit")
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Gates on Init.CommonTasks, then copies the source file into the session workspace, opens the
	''' copy in PowerPoint, maximizes it, and saves the presentation-level parameters before the
	''' final tasks run. Only the CommonTasks result can stop Init early; every other failure
	''' arrives as an exception.
	''' </summary>
	Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), _
												"Init")

		Dim _fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim src As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Try
			Dim prealable As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.CommonTasks( _
			Me.Resources, Me.Paths)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
													   "Init")
				Return prealable
			End If

			' Copie des fichiers sources dans l'espace de travail de la session
			src = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
			' The copy goes from the configured source folder to the session workspace folder, and
			' a single file pair is listed: File_SourceName_1 copied as File_DestinationName_1.
			src.SourceFolder = Me.Paths.SourceFilePath
			src.DestinationFolder = Me.Paths(Me.Resources)
			_fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			src.FileInfosList.Add(_fileInfos)
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(src, False)

			' Activation Application
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Activate()
			' Uses the same destination name as the copy, so the copy must come first. By the
			' Presentations.Open parameter order (ReadOnly, Untitled, WithWindow), the file opens
			' editable, under its own name and in a visible window.
			presentation = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

			' Activation Fichier
			If Not presentation Is Nothing Then
				' Maximizes the application's active window, and only when Open returned a
				' presentation.
				TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.SaveParamPresentation( _
			userParameters)

			' No result is read from FinalTasks, so Init goes on to MyBase.Init after it.
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.FinalTasks( _
			Me.Resources, Me.Paths, userParameters)

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "Init")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_Init_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "Init")
			Throw ex2
		Finally
			' Drops the local copy descriptors on every path, including exceptions.
			src = Nothing
			_fileInfos = Nothing
		End Try
		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
											   "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Prepares the opened presentation, shows slide 1 in Normal view, and saves the file before
	''' the final tasks; a FinalTasks state that is not Ok is returned instead of the base result.
	''' </summary>
	Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.CommonTasks( _
			presentation)

			'Active la première diapositive en mode normal
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.ActiveSlide( _
			Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

			' ExecuteMso runs the built-in FileSave command the way a ribbon click would, so it
			' saves the active presentation.
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			Dim prealable As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.FinalTasks( _
																												Me.Resources, Me.Paths)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return prealable
			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_InitComplete_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw ex2
		End Try
		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim bResult As Boolean = True
		' Becomes True only after every PreTest check passes. The Finally restores the view only
		' while it is still False, which means on an early return or an exception; after a full
		' pass the altered view is left in place for Test.
		Dim needUndo As Boolean = False

		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), _
												"PreTest")

		Try

			Dim prealable As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			' Later checks run only if the common tasks return Ok. The checks run in this order:
			' presentation still open, view adjustment, presentation active, tag, slides, final
			' tasks.
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.CommonTasks( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If

			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Activate(False)

			'Vérifie que la présentation n'a pas été fermée
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.GetPresentation( _
			Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If
			'Change le mode animation pour avoir tout sous les yeux
			bResult = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.HasNumberAnimationsVisible( _
			Me.Resources, Me.presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
			' A True result means the view was changed, so the restore blocks have state to undo.
			If bResult Then
				isInitialViewModified = True
			End If

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsPresentationActive( _
			Me.Resources, Me.presentation)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.TagOk(Me.Resources, _
																   presentation)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If

			' The 8 is handed to SlidesOk unchanged; the rule it sets is decided there.
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.SlidesOk(Me.Resources, _
																   Me.presentation, 8)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.FinalTasks(Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return prealable
			End If
			needUndo = True

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "PreTest")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_PreTest_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "PreTest")
			Throw ex2
		Finally

			' Example: if TagOk returns a state that is not Ok after the view was changed,
			' needUndo is still False, so the animation tab is re-selected and the pane visibility
			' is reset before that state is returned.
			If Not needUndo And isInitialViewModified Then
				If isTabAnimationSelected Then
					CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
				End If
				TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
			End If

		End Try
		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
											   "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Grades the presentation and always returns an Ok ReadyState for both a pass and a fail; only
	''' exceptions signal an error. The checks run in order and the first failure decides the
	''' message: advance mode, then show range, then the per-slide timing scan, then
	''' CheckTransition.
	''' </summary>
	Public Overrides Function Test( _
	ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result _
	) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		Dim isSlideTiming As Boolean = False
		Dim isOnClick As Boolean = False
		' Starts True. It becomes False when any slide's AdvanceTime differs from 1, which leads
		' to Html_Response_C unless a higher-priority case is found.
		Dim isDurationInCorrect As Boolean = True
		Dim index As Integer

		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), _
												"Test")
		' A fresh Result is assigned before anything can throw, so the ByRef caller never keeps an
		' older object.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

		Try

			' The show must advance by slide timings; any other mode fails with Html_Response_A
			' before the range or the slides are looked at.
			If presentation.SlideShowSettings.AdvanceMode <> Microsoft.Office.Interop.PowerPoint.PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_A")
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The show must cover all slides; a custom or ranged show fails with Html_Response_D.
			If presentation.SlideShowSettings.RangeType <> Microsoft.Office.Interop.PowerPoint.PpSlideShowRangeType.ppShowAll Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_D")
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Scans the slides from 1. A hidden slide or an on-click slide ends the scan at once,
			' while a wrong AdvanceTime is only recorded and the scan goes on. Example: slide 1
			' has AdvanceTime 2 and slide 3 is hidden, so isDurationInCorrect becomes False, then
			' isSlideTiming becomes True and the answer is D, not C.
			For index = 1 To presentation.Slides.Count
				'Bug édition 2003 => on vérifie si la transition est cachée
				If presentation.Slides(index).SlideShowTransition.Hidden = Microsoft.Office.Core.MsoTriState.msoTrue Then
					isSlideTiming = True
					Exit For
				ElseIf presentation.Slides(index).SlideShowTransition.AdvanceOnTime = Microsoft.Office.Core.MsoTriState.msoFalse Then
					isOnClick = True
					Exit For
				ElseIf presentation.Slides(index).SlideShowTransition.AdvanceTime <> 1 Then
					isDurationInCorrect = False
				End If
			Next

			' The cases are resolved with priority D (hidden), then B (on click), then C
			' (duration). Transitions are checked only when the timing is right.
			If isSlideTiming Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_D")
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			ElseIf isOnClick Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			ElseIf Not isDurationInCorrect Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_C")
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

			Else
				If Not CheckTransition(presentation) Then
					result.Score = 0
					result.Message = Me.Resources.GetStringValue("Html_Response_E")
					AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
					Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If

				' The only path that gives a score of 100: every earlier check passed and every
				' slide's transition matched.
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_Test_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw ex2
		Finally

			' Restores the view after every Test outcome, including an exception, whenever PreTest
			' recorded a change.
			If isInitialViewModified Then
				If isTabAnimationSelected Then
					CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
				End If
				TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
			End If

		End Try

		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
											   "Test", "Ok")
		Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' When CommonTasks is not Ok, it restores the application parameters and returns. If the state
	''' is None, it first tries to close all files in the workspace and template folders, and
	''' returns that result instead when it is not Ok. Example: None followed by a close returning
	''' Ok gives restored parameters and a returned None. The normal path restores presentation then
	''' application parameters around closing the working and other files, then closes the folder
	''' files, quits for a hidden presentation and runs the final tasks.
	''' </summary>
	Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), _
												"TestComplete")

		Try
			Dim prealable As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
			'Phase commune
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CommonTasks( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If prealable.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

					' Récupération de la collection de fichiers
					Dim closeResult As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
					Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If closeResult.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)
						AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
															   "TestComplete")
						Return closeResult
					End If
				End If

				TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication( _
				userParameters)
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
													   "TestComplete")
				Return prealable
			End If

			' Presentation-level parameters are restored first, and application-level ones only
			' after the other files are closed.
			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamPresentation( _
			userParameters)

			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseWorkingFile( _
			Me.Resources, 1)

			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseOtherFiles( _
			Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return prealable
			End If

			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication( _
			userParameters)

			' Récupération de la collection de fichiers
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
			Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return prealable
			End If

			TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.QuitAppForHiddenPresentation()
			prealable = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.FinalTasks( _
			Me.Resources, Me.Paths)
			If prealable.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return prealable
			End If
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_TestComplete_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
												   "TestComplete")
			Throw ex2
		Finally
			' Clears presentation on every exit, so no later phase touches the closed file.
			presentation = Nothing
		End Try
		AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#Region "Méthodes privées"

	''' <summary>
	''' Returns True only when every slide has the ppEffectDiamondOut entry effect and a file-based
	''' transition sound whose name equals the Var_SoundTransition resource. The first slide that
	''' does not match ends the scan with False. With no slides the loop does not run and the result
	''' is True.
	''' </summary>
	Private Function CheckTransition(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
		AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckTransition")
		Try
			Dim index As Integer

			For index = 1 To presentation.Slides.Count

				If presentation.Slides(index).SlideShowTransition.EntryEffect <> Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectDiamondOut Then
					AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
				"CheckTransition", "False")
					Return False
				End If

				' OrElse skips the name comparison once the sound type has already failed. Both
				' names are lower-cased, so names that differ only in letter case still match.
				If presentation.Slides(index).SlideShowTransition.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile OrElse _
					presentation.Slides(index).SlideShowTransition.SoundEffect.Name.ToLower() <> Me.Resources.GetStringValue("Var_SoundTransition").ToLower() Then
					AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
				"CheckTransition", "False")
					Return False
				End If
			Next

			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), _
				"CheckTransition", "True")
			Return True
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition")
			Throw
		Catch ex As Exception
			Dim ex2 As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
			"Une erreur est survenue durant la vérification de la fonction CheckTransition du point : " + Me.GetType().ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6521_CheckTransition_Error
			Trace.TraceError("Error : " + ex2.ToString())
			AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckTransition")
			Throw ex2
		End Try
	End Function

#End Region

#Region "Enumérations"
	''' <summary>
	''' One value per phase, placed on the wrapping exception in that phase's generic catch so a
	''' logged error shows which phase raised it.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU2x6521_PreInit_Error = 22493028
		AU2x6521_Init_Error = 22493029
		AU2x6521_InitComplete_Error = 22493030
		AU2x6521_PreTest_Error = 22493031
		AU2x6521_Test_Error = 22493032
		AU2x6521_TestComplete_Error = 22493033
		AU2x6521_CheckTransition_Error = 22493034
	End Enum
#End Region

End Class
