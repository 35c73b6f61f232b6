' Runs one graded PowerPoint exercise through the AssignedUnitModel lifecycle. PreInit checks the
' application and saves user settings. Init copies two resource files and opens the first one as
' the working presentation. InitComplete tags slide 8 and its master layout, then saves. PreTest
' validates the presentation, Test grades the one shape found on slide 8, and TestComplete
' restores settings and closes files. State passes between phases through the presentation and
' userParameters fields, so the phases must run in this order, and each phase calls its base
' implementation only after every helper has returned Ok.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
Imports System.Windows.Forms

Friend Class AU2x8513
	Inherits AssignedUnitModel


#Region "Private members"

	''' <summary>
	''' Set by SaveParamApplication in PreInit, then passed to SaveParamPresentation and FinalTasks
	''' in Init and to the Restore calls in TestComplete, so PreInit must succeed before those
	''' phases run.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Receives the value returned by TagDesignSM during InitComplete.
	''' </summary>
	Private shapeCount As Integer = 0
	''' <summary>
	''' The working copy opened in Init from the File_DestinationName_1 resource. InitComplete,
	''' PreTest and Test read it, and the Finally block of TestComplete resets it to Nothing, so it
	''' is Nothing before Init and after TestComplete.
	''' </summary>
	Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Class constructor"
#End Region

#Region "Class properties"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Reads and writes pioPaths. The phases use it for the source folder, the destination folder
	''' returned by Paths(Resources) and the template folder.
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

#Region "Class methods"


	''' <summary>
	''' Runs the installation check, then the dialog check, then the common setup, the parameter
	''' save and the final tasks. The first non-Ok ReadyState is returned as it is, and the base
	''' PreInit is never reached in that case.
	''' </summary>
	Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Try
			Dim initStatus As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			initStatus = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return initStatus
			End If
			initStatus = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return initStatus
			End If

			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, _
					Me.Paths, Nothing)
			' The parameters captured here are what TestComplete later restores, so this must run
			' before Init changes anything.
			Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


			initStatus = My.Component.PreInit.FinalTasks(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return initStatus
			End If

		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch ex As Exception
			' Any other exception is wrapped with AU2x8513_preinit_error, so the number alone
			' shows which phase failed.
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_preinit_error)
			Trace.TraceError("Error : " & ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw ee
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Copies the exercise files, opens the first one and applies the saved presentation
	''' parameters. A non-Ok result from Init.CommonTasks stops the phase before any file is
	''' touched.
	''' </summary>
	Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
		Dim file As Plugin.Base.Component.FileInfos
		Try
			Dim initStatus As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			initStatus = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
				Return initStatus
			End If

			' One copy job: both files go from SourceFilePath into the folder Paths(Resources)
			' returns, each under its destination name taken from the resources.
			Dim fiMoveFiles As Plugin.Base.Component.FolderInfos = New Plugin.Base.Component.FolderInfos()
			fiMoveFiles.SourceFolder = Me.Paths.SourceFilePath()
			fiMoveFiles.DestinationFolder = Me.Paths(Me.Resources)

			file = New Plugin.Base.Component.FileInfos( _
					Me.Resources.GetStringValue("File_SourceName_1"), _
					Me.Resources.GetStringValue("File_DestinationName_1"))
			fiMoveFiles.FileInfosList.Add(file)

			file = New Plugin.Base.Component.FileInfos( _
					Me.Resources.GetStringValue("File_SourceName_2"), _
					Me.Resources.GetStringValue("File_DestinationName_2"))
			fiMoveFiles.FileInfosList.Add(file)


			' The copy has to finish before openFile, which opens the copied file from the
			' destination folder, not the source.
			Plugin.Base.Component.FileSystem.FileCopy(fiMoveFiles, False)


			ApplicationManager.Application.Activate()

			' openFile is given the resource key rather than the file name. If it returns Nothing,
			' the window is left as it is and the later phases see a Nothing presentation.
			Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
			If Me.presentation IsNot Nothing Then
				ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			End If

			My.Component.Init.SaveParamPresentation(Me.userParameters)

			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_init_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw ee
		Finally
			' Runs on every exit, including the rethrow paths.
			file = Nothing
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Prepares the opened copy for grading by tagging its current shapes, then saves it so the
	''' tags are written to the file.
	''' </summary>
	Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim _Tag As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
		Dim _Common As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common

		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try
			My.Component.InitComplete.CommonTasks(Me.presentation)
			' Switches to normal view on slide 1 before tagging.
			My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
			' Slide 8 is the slide tagged here, checked in PreTest and inspected in Test; changing
			' it in one place alone would make Test look at a different slide.
			My.Component.InitComplete.TagShapes(Me.presentation, 8, False)
			Me.shapeCount = _Tag.TagDesignSM(Me.presentation, 0)
			' Finds the master custom layout whose name matches slide 8's layout name and tags
			' that layout.
			_Tag.TagSlideMasterLayout(_Common.GetMasterCustomLayout(Me.presentation.Slides(8).CustomLayout.Name, Me.presentation, 1))
			' Runs the ribbon's FileSave command on the active presentation, so the tags just
			' applied are stored in the saved file.
			ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			Dim initStatus As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
			initStatus = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
				Return initStatus
			End If
		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_initcomplete_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw ee
		Finally
			' Both helper objects are released on every exit path.
			_Tag = Nothing
			_Common = Nothing
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' Checks that the working presentation is still usable before grading. The checks run in
	''' order, and the first non-Ok status is returned unchanged to the caller.
	''' </summary>
	Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try

			Dim initStatus As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			initStatus = My.Component.PreTest.CommonTasks(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If

			ApplicationManager.Activate(False)

			' Looks the presentation up by its File_DestinationName_1 value, the same file Init
			' opened.
			initStatus = My.Component.PreTest.GetPresentation(Me.Resources, _
				   Me.Paths, Me.presentation, _
				   Me.Resources.GetStringValue("File_DestinationName_1"))
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If


			initStatus = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If
			initStatus = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If

			' Checks slide 8, the slide tagged in InitComplete.
			initStatus = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If

			initStatus = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 8, 0, 0)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If

			initStatus = My.Component.PreTest.FinalTasks(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return initStatus
			End If

		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_pretest_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw ee
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Grades the shape on slide 8 with a score of 0 or 100 and a resource message. Every graded
	''' outcome returns an Ok ReadyState, so a failed exercise shows only in result and never in the
	''' returned status.
	''' </summary>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim _Tag As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
		Dim nTags As Integer = 0
		Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

		' Created before the Try, so the caller always gets a new Result object, even when an
		' exception follows.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

		Try

			' shape is read by the checks below, so CountTagShape is expected to supply it
			' whenever it reports exactly one.
			nTags = _Tag.CountTagShape(Me.presentation, 8, String.Empty, shape)

			' No shape found gives Html_Response_SRF; two or more shapes give Html_Response_B.
			If nTags = 0 Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			If (nTags > 1) Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Evaluated before ObjectVideo so that OLE objects get their own message, E, instead
			' of the generic SRF.
			If shape.Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject _
					Or shape.Type = Microsoft.Office.Core.MsoShapeType.msoOLEControlObject _
					Or shape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedOLEObject Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_E")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' A movie action button is an AutoShape and not a media shape, so it is caught here
			' with message D before the media check.
			If shape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape AndAlso shape.AutoShapeType = MsoAutoShapeType.msoShapeActionButtonMovie Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_D")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Any other shape that is not a movie media shape gets the same SRF message as the
			' case with no shape.
			If Not ObjectVideo(shape) Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' The shape name must equal the part of File_DestinationName_2 before its first dot.
			' For example, "clip.wmv" gives "clip", and "my.clip.wmv" gives "my".
			If shape.Name <> Me.Resources.GetStringValue("File_DestinationName_2").Split(Convert.ToChar("."))(0) Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_C")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' The video must be set to play on entry, and StopAfterSlides must be 0; failing
			' either gives message F.
			If shape.AnimationSettings.PlaySettings.PlayOnEntry <> True OrElse _
					shape.AnimationSettings.PlaySettings.StopAfterSlides <> 0 Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_F")
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
				Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If


			' Reached only when every earlier check passed.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_test_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw ee
		Finally
			_Tag = Nothing
			shape = Nothing
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
		Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Restores the user's settings and closes the exercise files. Two paths are taken, depending
	''' on what TestComplete.CommonTasks returns.
	''' </summary>
	Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try
			Dim initStatus As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			initStatus = My.Component.TestComplete.CommonTasks(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' A None status first closes everything in the destination and template folders.
				' If that close fails, application parameters are restored and its status is
				' returned instead of the original one.
				If initStatus.ReadyState = ReadyState.EnuReadyState.None Then
					Dim initStatusTmp As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

					initStatusTmp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If initStatusTmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
						Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return initStatusTmp
					End If

				End If
				' For any other non-Ok status, only the application parameters are restored before
				' the original status is returned.
				My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

				Return initStatus
			End If

			' Presentation parameters are restored while the working file is still open, just
			' before CloseWorkingFile closes it.
			My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			initStatus = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return initStatus
			End If
			' Application parameters are restored only after CloseOtherFiles has returned Ok.
			My.Component.TestComplete.RestoreParamApplication(Me.userParameters)


			' The final sweep over the destination and template folders runs before
			' QuitAppForHiddenPresentation and FinalTasks.
			initStatus = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return initStatus
			End If

			My.Component.TestComplete.QuitAppForHiddenPresentation()
			initStatus = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If initStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return initStatus
			End If

		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_testcomplete_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw ee
		Finally
			' Clearing the field here covers every exit, including early returns and rethrows, so
			' the presentation is never reused by a later run.
			Me.presentation = Nothing
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function


	''' <summary>
	''' Returns True only for a media shape whose media type is movie; every other shape returns
	''' False.
	''' </summary>
	Private Function ObjectVideo(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
		Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "ObjectSound")
		Try
			' OrElse stops before MediaType is read when the shape is not a media shape.
			If shape.Type <> Microsoft.Office.Core.MsoShapeType.msoMedia OrElse shape.MediaType <> PpMediaType.ppMediaTypeMovie Then
				Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "ObjectSound", "False")
				Return False
			End If

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "ObjectSound", "True")
			Return True
		Catch ee As WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "ObjectSound")
			Throw
		Catch ex As Exception
			' Wrapped with AU2x8513_objectvideo_error, so errors here are told apart from the Test
			' error that calls this method.
			Dim ee As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ObjectSound du point : " & Me.GetType.ToString, ex)
			ee.ErrorNumber = CInt(enuExceptionNumber.AU2x8513_objectvideo_error)
			Trace.TraceError("Error : " + ee.ToString())

			Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "ObjectSound")
			Throw ee
		End Try

	End Function

#End Region

#Region "Exception enumeration"

	''' <summary>
	''' Enumerates exception for this class.
	''' Each value is associated with PreInit, Init, ... that acts as a prefix
	''' to constitute an error "family"
	''' </summary>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' Each Catch block stores one of these values through CInt in ErrorNumber. The values must
		''' stay distinct so that a logged number points back to a single method.
		''' </summary>
		AU2x8513_preinit_error = 74532001
		AU2x8513_init_error = 74532002
		AU2x8513_initcomplete_error = 74532003
		AU2x8513_pretest_error = 74532004
		AU2x8513_test_error = 74532005
		AU2x8513_testcomplete_error = 74532006
		AU2x8513_objectvideo_error = 74532007
	End Enum

#End Region


End Class
