' Runs one PowerPoint exercise through the host's phase sequence. PreInit checks the application
' and captures the user's settings. Init copies a source file into the working folder and opens
' it, InitComplete saves it, and PreTest makes sure a presentation is open. Test grades the file
' the user produced, and TestComplete restores the settings and closes the files. Each phase hands
' its shared steps to My.Component helpers, returns at once any ReadyState that is not Ok, and
' otherwise falls through to the base implementation. The oUserParameters captured in PreInit and
' the presentation2013 opened in Init are carried across phases, so PreInit must run before Init
' and TestComplete.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports Microsoft.Office.Core
Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop
Imports System.Diagnostics.Trace
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' One assigned unit. Every phase wraps unexpected exceptions in a WindowsApplicationException
''' carrying that phase's enum number, and rethrows WindowsApplicationException instances unchanged.
''' </summary>
Friend Class AU2x8605
	Inherits AssignedUnitModel


#Region " Champs Privés "
	''' <summary>
	''' Typed view over the base field pioPaths: the getter casts it with CType, which throws if the
	''' stored object cannot be converted to Paths, and the setter writes back to that same field.
	''' </summary>
	Protected Property Paths As Paths
		Get
			Return CType(Me.pioPaths, Paths)
		End Get
		Set(value As Paths)
			Me.pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Filled by SaveParamApplication in PreInit, then passed to Init's SaveParamPresentation and
	''' FinalTasks and to TestComplete's restore calls; it stays Nothing if PreInit has not run.
	''' </summary>
	Private oUserParameters As Tools.UserParameters

	''' <summary>
	''' Presentation opened in Init, handed to InitComplete's common tasks, and cleared in
	''' TestComplete's Finally block.
	''' </summary>
	Private presentation2013 As Ppt.Presentation = Nothing

	''' <summary>
	''' Only the first member has an explicit value; each later one is the previous plus one, so
	''' init_error is 74532110 and hasonepresentationopen_error is 74532115.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU2x8605_preinit_error = 74532109
		AU2x8605_init_error
		AU2x8605_initcomplete_error
		AU2x8605_pretest_error
		AU2x8605_test_error
		AU2x8605_testcomplete_error
		AU2x8605_hasonepresentationopen_error
	End Enum

#End Region

	Public Overrides ReadOnly Property Guid As System.Guid
		Get

		End Get
	End Property


	''' --------------------------------------------------------
	''' <summary>
	''' Opérations de pré-initialisation 
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

		' Every exit path below, whether return or throw, calls FinTrace so each DebutTrace is
		' closed exactly once.
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'----------------------------- Opération 1 : Vérification si l'application est installée ----------------------------'
			Dim oReadyStateApplicationInstalled As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			' The installation check runs first; a non-Ok state is returned as is and all later
			' steps are skipped.
			If oReadyStateApplicationInstalled.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyStateApplicationInstalled
			End If

			'----------------------------- Opération 2 : Vérifie si une  boite de dialogue est ouverte ----------------------------'
			Dim oReadyStateDialogBoxClosed As ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			' An open dialog box stops the phase before any settings are saved.
			If oReadyStateDialogBoxClosed.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyStateDialogBoxClosed
			End If

			'----------------------------- Opérations communes ------------------------------------'
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)


			'----------------------------- Opération 1 : Sauvegarde des paramètres de réglages de l'application --------------------------------'
			oUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

			'----------------------------- Opération finale --------------------------------'
			Dim oReadyStateFinaltask = My.Component.PreInit.FinalTasks(Me.Resources)
			' Only a non-Ok final state returns early; when it is Ok, control falls through to the
			' base PreInit after the Try block.
			If oReadyStateFinaltask.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyStateFinaltask
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			' A bare Throw rethrows the host's own exception with its original stack and error
			' number.
			Throw
		Catch ex As Exception
			' Any other exception is wrapped so the caller always receives a
			' WindowsApplicationException carrying this phase's number.
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_preinit_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw oWinEx
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every check above returned Ok.
		Return MyBase.PreInit()
	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Opérations d'initialisation pour le poste étudiant
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
		' Declared outside the Try block so the Finally block can see it.
		Dim oFileInfos As FileInfos

		Try
			'----------------------------- Opérations communes findealgorithme ------------------------------------'
			Dim oReadyStateCommonFDA As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
			' If the common tasks are not Ok, nothing is copied or opened.
			If oReadyStateCommonFDA.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return oReadyStateCommonFDA
			End If

			'----------------------------- Opération 1 : Copie des fichiers dans le répertoire de travail ------------------------------'
			Dim oFolderInfos As New FolderInfos With
			{
				.SourceFolder = Me.Paths.SourceFilePath,
				.DestinationFolder = Me.Paths(Me.Resources)
			}

			' Source and destination file names come from the resource keys File_SourceName_1 and
			' File_DestinationName_1, so the copied file gets the name that openFile looks up
			' below.
			oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

			oFolderInfos.FileInfosList.Add(oFileInfos)

			' The copy must finish before the file is opened, because openFile works on the
			' destination file.
			FileSystem.FileCopy(oFolderInfos, False)

			'----------------------------- Opération 2 : Ouverture des fichiers --------------------------------'
			My.Component.ApplicationManager.Application.Activate()

			' openFile takes the resource key rather than a file name and may return Nothing,
			' which is why the result is tested before the window is used.
			presentation2013 = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

			' The active window is maximized only when a presentation was actually opened.
			If Not presentation2013 Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
			End If

			'----------------------------- Opération 3 : Sauvegarde paramètres présentation --------------------------------'
			My.Component.Init.SaveParamPresentation(oUserParameters)

			'----------------------------- Opération finale --------------------------------'
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, oUserParameters)

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_init_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw oWinEx
		Finally
			' Runs on success, early return and exception alike, dropping the local reference to
			' the file entry.
			If Not oFileInfos Is Nothing Then
				oFileInfos = Nothing
			End If
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "Init")

		' The base Init result is returned only after all steps ran without error.
		Return MyBase.Init()

	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Opérations d'initcomplete
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		' After the common tasks, the ribbon's FileSave command is run through
		' CommandBars.ExecuteMso, so the file is saved as it was opened before FinalTasks runs.
		Try
			'----------------------------- Opérations communes ------------------------------------'
			My.Component.InitComplete.CommonTasks(Me.presentation2013)

			'----------------------------- Opération 1 : Sauvegarde des fichiers tel quel ------------------------------------'


			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			'----------------------------- Opération finale --------------------------------'
			Dim oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			' A non-Ok final state skips the base InitComplete.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return oReadyState
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_initcomplete_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw oWinEx
		End Try


		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

		' Reached only when FinalTasks returned Ok.
		Return MyBase.InitComplete()
	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Opérations de pré-test
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

		' Checks are chained; the first non-Ok state is returned and the checks after it are not
		' run.
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			'----------------------------- Opérations communes ------------------------------------'
			Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			' When the common pre-test tasks fail, the application is not activated.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'----------------------------- Opération 1 : L'application a-t-elle été activé ? --------------------------------'
			My.Component.ApplicationManager.Activate(False)

			'----------------------------- Opération 2 : Y'a t'il une présentation -------------------------------------------'
			oReadyState = Me.HasOnePresentationOpen
			' With no open presentation, HasOnePresentationOpen yields ShowDialogAndStartAgain
			' with a warning message, which is passed straight back to the host.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'----------------------------- Opération finale --------------------------------'
			oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
			' The final tasks run only once a presentation is known to be open.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_pretest_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw oWinEx
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

		' Reached only when all three checks were Ok.
		Return MyBase.PreTest()
	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Opérations de test
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

		' The path and name refer to the user's result file under File_DestinationName_2, not the
		' file copied in Init.
		Dim sPathFile As String
		Dim sNameFile As String
		' True when the result file was already open before the test, which decides whether the
		' test closes it afterwards.
		Dim bPreviousPPPListOpen As Boolean = False
		Dim sCaptionWindows As String
		' Window used only to read the caption; it may be a temporary window created below.
		Dim ppDocument As Ppt.DocumentWindow = Nothing
		Dim oPresentation As Ppt.Presentation = Nothing

		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
		' A new Result is created before any check, so every early return carries a score and
		' message.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		Try
			'----------------------------- Opérations communes ------------------------------------'

			sPathFile = Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")))
			' Bare file name, used both to match it against open presentations and to index the
			' Presentations collection.
			sNameFile = Me.Resources.GetStringValue("File_DestinationName_2")

			' Test 1 Verifie que la présentation existe
			If Not System.IO.File.Exists(sPathFile) Then
				' A missing file gives a score of 0 but still returns Ok: a failed exercise is a
				' grading result, not a phase error.
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Test 2 Vérifie que la présentation n'est pas déjà ouverte
			For iCount As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
				'La collection "Presentations" contient toutes les présentations ouvertes
				If My.Component.ApplicationManager.Application.Presentations.Item(iCount).Name.ToLower = sNameFile.ToLower Then
					' The match ignores case, so an open "Rapport.PPT" matches a resource name
					' "rapport.ppt"; the Presentations collection is indexed from 1.
					bPreviousPPPListOpen = True
					Exit For
				End If
			Next

			' The file is opened only if it was not already open, so the user's own instance is
			' left alone.
			If Not bPreviousPPPListOpen Then
				'Ouverture du fichier
				Try
					' Opened with ReadOnly and Untitled set to false and WithWindow set to true;
					' the new presentation then becomes the active one.
					My.Component.ApplicationManager.Application.Presentations.Open(sPathFile, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
					oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
				Catch ex As Exception
					' A file that exists but cannot be opened is graded as failed, with score 0,
					' rather than raised as an error.
					result.Score = 0
					result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
					Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End Try
			End If

			If bPreviousPPPListOpen = True Then
				' An already open file is taken from the collection by its name instead of being
				' opened a second time.
				oPresentation = My.Component.ApplicationManager.Application.Presentations(sNameFile)
			End If

			' The tag count is read now because the presentation may be closed before Test 3
			' evaluates it.
			Dim iTagsCount As Integer = oPresentation.Tags.Count

			' A presentation without a window has no caption to read, so a minimized window is
			' created for the read and closed right after.
			Dim isWindowAdded As Boolean = oPresentation.Windows.Count = 0
			If isWindowAdded Then
				ppDocument = oPresentation.NewWindow()
				ppDocument.WindowState = Ppt.PpWindowState.ppWindowMinimized
			Else
				' The first existing window is used; windows are indexed from 1.
				ppDocument = oPresentation.Windows(1)
			End If
			' The caption is copied into a string so it stays usable after the window or
			' presentation is closed.
			sCaptionWindows = ppDocument.Caption
			' Only a window this method created is closed; the user's own windows are kept.
			If isWindowAdded Then ppDocument.Close()

			If Not bPreviousPPPListOpen = True Then
				' The presentation is closed only if this method opened it.
				oPresentation.Close()
			End If

			'--- Test 3
			If iTagsCount = 0 Or (Not sCaptionWindows.Contains(Me.Resources.GetStringValue("Var_Presentation2003_1")) And Not sCaptionWindows.Contains(Me.Resources.GetStringValue("Var_Presentation2003_2"))) Then
				' Fails when there are no tags, or when the caption contains neither
				' Var_Presentation2003_1 nor Var_Presentation2003_2. For example, 3 tags and a
				' caption containing only the second string pass. Or and And do not short-circuit,
				' so every operand is evaluated.
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Full score is given only after all three tests pass.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_test_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oWinEx
		End Try

		' This exit path carries the Ok label; every failing branch above returns with its own
		' label.
		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Opérations du testcomplete
	''' </summary>
	''' --------------------------------------------------------
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			'----------------------------- Opérations communes ------------------------------------'
			Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			' A non-Ok result from the common tasks skips the normal cleanup. When the state is
			' None, the files in the working and template folders are closed first, and on every
			' such path the application settings are restored before returning.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

				If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
					' Uses the same folder pair as the normal path further down.
					Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						' Settings are restored even when the close fails, and that failure state
						' is returned instead of the original one.
						My.Component.TestComplete.RestoreParamApplication(oUserParameters)
						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeState
					End If
				End If

				' Reached both for a None state whose close succeeded and for any other non-Ok
				' state.
				My.Component.TestComplete.RestoreParamApplication(oUserParameters)

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

				' The original non-Ok state from the common tasks is returned, not the close
				' result.
				Return oReadyState
			End If

			'----------------------------- Opération 1 : Restauration des paramètres de réglages de l'application --------------------------------'
			My.Component.TestComplete.RestoreParamPresentation(oUserParameters)

			'----------------------------- Opération 2 : Fermeture des fichiers ouverts --------------------------------'
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

			'----------------------------- Opération 3 : Fermeture de toutes les autres présentations si elles sont ouvertes --------------------------------'
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' Before this point, the presentation settings were restored and working file 2 was
			' closed. A failure to close the other presentations returns here, before the
			' application settings are restored.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'----------------------------- Opération 1 : Restauration des paramètres de réglages de l'application --------------------------------'
			My.Component.TestComplete.RestoreParamApplication(oUserParameters)

			'----------------------------- Opération 4 :Fermeture des applications ouvertes (documents, po, ...) --------------------------------'
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			' Folder files are closed after the application settings are restored; a failure here
			' returns before any hidden presentation is handled.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'----------------------------- Opération 5 :Quittez l'application si présentation cachée --------------------------------'
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			'----------------------------- Opération finale --------------------------------'
			oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			' A non-Ok final state skips the base TestComplete.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_testcomplete_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oWinEx
		Finally
			' The Finally block clears the reference on every exit, including returns and thrown
			' exceptions.
			If Not presentation2013 Is Nothing Then
				presentation2013 = Nothing
			End If
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

		' Reached only when every cleanup step returned Ok.
		Return MyBase.TestComplete()
	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' Retourne un Boolean, vérifie que l'on a une présentaion ouverte
	''' </summary>
	''' <returns>Boolean</returns>
	''' --------------------------------------------------------
	Private Function HasOnePresentationOpen() As ReadyState
		' Built on every call but filled only when no presentation is open.
		Dim oMsgBox As New MessageBoxContent
		Tracehelp.DebutTrace(Me.GetType.ToString, "HasOnePresentationOpen")
		Try
			' Only a count of zero fails; any number of open presentations, including ones
			' unrelated to the exercise, passes.
			If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
				With oMsgBox
					.Message = Me.Resources.GetStringValue("General_Message_C")
					.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Warning
				End With
				Tracehelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen", "ShowDialogAndStartAgain")
				' The dialog content travels inside the ReadyState so the host can show it and
				' restart the phase.
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
			End If

			Tracehelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen", "Ok")
			' Ok is returned with no message when at least one presentation is open.
			Return New ReadyState(ReadyState.EnuReadyState.Ok)
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen")
			Throw
		Catch ex As Exception
			Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la fonction HasOnePresentationOpen de la classe : " & Me.GetType.ToString, ex)
			oWinEx.ErrorNumber = enuExceptionNumber.AU2x8605_hasonepresentationopen_error
			System.Diagnostics.Trace.TraceError("Error : " & oWinEx.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen")
			' Wrapped with its own error number so the host can tell this check's failures apart
			' from the PreTest number.
			Throw oWinEx
		End Try
	End Function

	''' --------------------------------------------------------
	''' <summary>
	''' test l'existance d'un fichier il retourne vrai si il a supprimé le fichier
	''' </summary>
	''' <param name="sPathFile">le chemin de01 fichier</param>
	''' <returns>retourne vrai si la suppression a réussi </returns>
	''' --------------------------------------------------------
	Private Function DeleteFile(ByVal sPathFile As String) As Boolean

		Tracehelp.DebutTrace("TestComplete", "DeleteComplete")

		' A path that is not an existing directory deletes nothing and returns True.
		If System.IO.Directory.Exists(sPathFile) Then

			' All files, including those in subfolders, are deleted first, then the top-level
			' subfolders themselves.
			Dim filesString As String() = System.IO.Directory.GetFiles(sPathFile, "*", System.IO.SearchOption.AllDirectories)
			' Lists only immediate subfolders; each is removed with its contents below.
			Dim directoriesString As String() = System.IO.Directory.GetDirectories(sPathFile)

			' gestion  des fichiers
			For Each fileString As String In filesString
				Try
					Dim oFile As System.IO.FileInfo = New System.IO.FileInfo(fileString)
					oFile.Delete()

				Catch ex As Exception
					Tracehelp.FinTrace("TestComplete", "DeleteComplete", "False")
					' The first file that cannot be deleted stops the method, leaving the
					' remaining files and every folder in place.
					Return False
				End Try
			Next

			'gestion des dossiers
			For Each directoryString As String In directoriesString
				Try

					' DeleteAllContents removes any files or subfolders still under this
					' directory.
					My.Computer.FileSystem.DeleteDirectory(directoryString, FileIO.DeleteDirectoryOption.DeleteAllContents)

				Catch ex As System.Exception
					Tracehelp.FinTrace("TestComplete", "DeleteComplete", "False")
					' A failure on one folder leaves the later folders in place and returns False.
					Return False
				End Try
			Next

		End If
		Tracehelp.FinTrace("TestComplete", "DeleteComplete", "True")
		' True means every listed file and folder was deleted, or that there was no directory to
		' clean.
		Return True
	End Function


End Class
