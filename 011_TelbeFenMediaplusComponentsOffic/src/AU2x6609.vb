' Drives one PowerPoint exercise through the host's assigned-unit phases, PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, with each phase handing its steps to the matching
' My.Component helper group. PreInit checks the application and saves the user's application
' settings into userParameters. Init copies the exercise file to a working copy, opens it as
' presentation and saves the presentation settings, and InitComplete then saves that working file.
' PreTest checks presentation again before Test scores it, and TestComplete restores the saved
' settings, closes files and drops presentation. Each phase stops at the first helper state that
' is not Ok and returns it, and wraps any other exception into a WindowsApplicationException
' carrying that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' The fields userParameters and presentation carry state from one phase to the next, so the phases
''' must run in their declared order on the same instance.
''' </summary>
Friend Class AU2x6609
	Inherits AssignedUnitModel

#Region "Enumerations"

	''' <summary>
	''' Codes d'erreur du composant
	''' </summary>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' Each phase's catch-all handler stamps its wrapped exception with one of these numbers;
		''' the six values run consecutively from PreInit to TestComplete, so a logged number
		''' identifies the phase that failed.
		''' </summary>
		AU2x6609_PreInit_Error = 22493110
		AU2x6609_Init_Error = 22493111
		AU2x6609_InitComplete_Error = 22493112
		AU2x6609_PreTest_Error = 22493113
		AU2x6609_Test_Error = 22493114
		AU2x6609_TestComplete_Error = 22493115
	End Enum

#End Region

#Region "Variables"

	''' <summary>
	''' Paramètres de l'utilisateur
	''' </summary>
	Private userParameters As UserParameters

	''' <summary>
	''' Objet Présentation 
	''' </summary>
	Private presentation As Presentation = Nothing

#End Region

#Region "Properties"

	''' <summary>
	''' Identifier of the assigned unit.
	''' </summary>
	Public Overrides ReadOnly Property Guid As Guid
		Get
			Return New Guid()
		End Get
	End Property

	''' <summary>
	''' A thin wrapper over pioPaths, so assigning it here changes the paths that every phase reads.
	''' </summary>
	Protected Property Paths As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "Constructeur"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Main"

	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try

			Dim missionReadiness As AssignedUnit.ReadyState

			' Each check returns its own non-Ok state at once, calling FinTrace first so every
			' DebutTrace entry gets a matching exit.
			missionReadiness = My.Component.PreInit.isApplicationInstalled(resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return missionReadiness

			missionReadiness = My.Component.PreInit.IsDialogBoxClosed(resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return missionReadiness

			My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths, Nothing)

			' userParameters is captured here, before Init opens the exercise file, because Init
			' adds presentation settings to it and TestComplete restores from it; if PreInit is
			' skipped, the field is still Nothing for those calls.
			userParameters = My.Component.PreInit.SaveParamApplication(resources)

			missionReadiness = My.Component.PreInit.FinalTasks(resources)
            If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return missionReadiness

		Catch ex As WindowsApplicationException

			' An existing WindowsApplicationException is rethrown unchanged with Throw, which
			' keeps its stack trace and error number instead of wrapping it a second time.
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw

		Catch ex As Exception

			' Wraps the unexpected error with the original as InnerException, tags it with the
			' PreInit code and logs it before throwing; the other phases repeat this pattern with
			' their own codes.
			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_PreInit_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw exception

		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Reached only when every check returned Ok, so the final state comes from the base class.
		Return MyBase.PreInit()

	End Function

	Public Overrides Function Init() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

		Dim sourceDestFileList As FileInfos
		Dim sourceDestDirectoryList As FolderInfos

		Try

			Dim missionReadiness = My.Component.Init.CommonTasks(resources, Paths)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "Init") : Return missionReadiness

			' The copy list is one folder pair holding one file pair: the resource names
			' File_SourceName_1 and File_DestinationName_1 map the source exercise file to its
			' working copy in the folder given by Paths(resources).
			sourceDestDirectoryList = New FolderInfos
			sourceDestDirectoryList.SourceFolder = Paths.SourceFilePath
			sourceDestDirectoryList.DestinationFolder = Paths(resources)

			sourceDestFileList = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
			sourceDestDirectoryList.FileInfosList.Add(sourceDestFileList)

			FileSystem.FileCopy(sourceDestDirectoryList, False)

			My.Component.ApplicationManager.Application.Activate()

			' Opens the copied file under the same destination name; for PowerPoint's
			' Presentations.Open the three flags mean not read-only, not untitled and with a
			' window, so the file gets a visible window that the next lines can maximize.
			presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

			' Maximizing goes through ActiveWindow, so it is skipped when Open returned Nothing;
			' the later phases still receive the presentation field as it stands.
			If presentation IsNot Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			End If

			' Runs after the presentation is open and stores its settings in the userParameters
			' from PreInit, so that TestComplete can restore them through
			' RestoreParamPresentation.
			My.Component.Init.SaveParamPresentation(userParameters)
			My.Component.Init.FinalTasks(resources, Paths, userParameters)

		Catch ex As WindowsApplicationException

			Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw

		Catch ex As Exception

			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_Init_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw exception

		Finally

			' The copy lists are needed only for FileCopy, so the Finally clears them on every
			' exit path, including the early return.
			sourceDestFileList = Nothing
			sourceDestDirectoryList = Nothing

		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()

	End Function

	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

		Try

			My.Component.InitComplete.CommonTasks(presentation)

			'Enregistrement du fichier de travail 
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			' FinalTasks runs after the save, so the working file is already written even when
			' this returns a state that is not Ok.
			Dim missionReadiness = My.Component.InitComplete.FinalTasks(resources, Paths)
            If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return missionReadiness

		Catch ex As WindowsApplicationException

			Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw

		Catch ex As Exception

			' The message text matches the one in Init; only the InitComplete error number tells
			' the two apart in the logs.
			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_InitComplete_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw exception

		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()

	End Function

	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

		Try

			Dim missionReadiness = My.Component.PreTest.CommonTasks(resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

			My.Component.ApplicationManager.Activate(False)

			' GetPresentation receives the stored presentation and the working file name; the
			' checks that follow run in sequence, each only after the previous one returned Ok,
			' and SlidesOk is given the literal 4.
			missionReadiness = My.Component.PreTest.GetPresentation(resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

			missionReadiness = My.Component.PreTest.IsPresentationActive(resources, presentation)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

			missionReadiness = My.Component.PreTest.TagOk(resources, presentation)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

			missionReadiness = My.Component.PreTest.SlidesOk(resources, presentation, 4)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

			missionReadiness = My.Component.PreTest.FinalTasks(resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return missionReadiness

		Catch ex As WindowsApplicationException

			Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw

		Catch ex As Exception

			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_PreTest_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw exception

		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()

	End Function

	''' <summary>
	''' When no exception escapes, Test returns Ok, and the verdict travels through the ByRef
	''' result, which is replaced with a new Result before any check so the caller never sees a
	''' previous one.
	''' </summary>
	Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

		result = New Result

		Try

            'Si l'utilisateur n'a pas ouvert le mot de passe
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileDocumentEncrypt") Then

                ' GetPressedMso reports whether the FileDocumentEncrypt ribbon control is pressed;
                ' when it is not pressed, the score is 0 and the Html_Response_A message is
                ' returned at once, with the exit trace tagged Html_Response_A.
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' When the control is pressed, the score is 100 and execution falls through to the
                ' shared exit, which traces Ok.
                result.Score = 100
                result.Message = resources.HtmlWellDone

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

		Catch ex As Exception

			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_Test_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw exception

		End Try

		Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

		Try

			Dim missionReadiness = My.Component.TestComplete.CommonTasks(resources)
			' A non-Ok state from CommonTasks skips the normal close sequence. Only Fail also
			' closes the files in the exercise folders. Every non-Ok state still restores the
			' application settings, also when that close fails.
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

				' The extra close runs only when the state equals EnuReadyState.None, and if it
				' fails, closeReadiness replaces the CommonTasks state as the return value.
				If missionReadiness.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

					Dim closeReadiness = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
					If closeReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then My.Component.TestComplete.RestoreParamApplication(userParameters) : Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return closeReadiness

				End If

				My.Component.TestComplete.RestoreParamApplication(userParameters)
				Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return missionReadiness

			End If

			' In the normal close sequence, presentation settings are restored before
			' CloseWorkingFile closes the working file; application settings are restored only
			' after CloseOtherFiles returns Ok, so a failure there returns without restoring them.
			My.Component.TestComplete.RestoreParamPresentation(userParameters)

			My.Component.TestComplete.CloseWorkingFile(resources, 1)

			missionReadiness = My.Component.TestComplete.CloseOtherFiles(resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return missionReadiness

			My.Component.TestComplete.RestoreParamApplication(userParameters)

			' The folders given by Paths(resources) and Paths.TemplateFolder(resources) are closed
			' after the settings are restored, and QuitAppForHiddenPresentation and FinalTasks run
			' only when that close returns Ok.
			missionReadiness = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return missionReadiness

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            missionReadiness = My.Component.TestComplete.FinalTasks(resources, Paths)
			If missionReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return missionReadiness

		Catch ex As WindowsApplicationException

			Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw

		Catch ex As Exception

			Dim exception = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
			exception.ErrorNumber = enuExceptionNumber.AU2x6609_TestComplete_Error
			Trace.TraceError("Error : " & exception.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw exception

		Finally

			'Libération des objets
			presentation = Nothing

		End Try

		' By this point the Finally has already cleared presentation, as it does on every other
		' exit, so any later call on this instance sees Nothing.
		Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()

	End Function

#End Region

End Class
