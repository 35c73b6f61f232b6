' Runs one graded PowerPoint exercise through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, overriding each step of the base unit model. PreInit checks the
' application and saves the user's application settings into userParameters. Init copies the
' exercise file into the working folder and opens it into the presentation field. PreTest and Test
' then inspect that same presentation: slide 1 must end with a solid background of NEW_COLOR,
' every later slide a solid INITIAL_COLOR, and neither the slide master nor slide 1's layout may
' carry NEW_COLOR. TestComplete restores the saved settings, closes the files and clears the
' presentation. The steps share both fields, so they must run in lifecycle order.
#Region "Imports"

Imports System.Windows.Forms

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

#End Region

''' <summary>
''' Every lifecycle method follows the same pattern: trace entry, return any non-Ok ReadyState from
''' a helper at once, rethrow WindowsApplicationException unchanged, wrap any other exception with a
''' phase-specific enuExceptionNumber, and end by calling the base implementation.
''' </summary>
Friend Class AU2x6501
	Inherits AssignedUnitModel

	#Region "Variables"

	''' <summary>
	''' Variables 
	''' </summary>
	Private userParameters As UserParameters
	''' <summary>
	''' Set when Init opens the working file, read by InitComplete, PreTest and Test, and set back
	''' to Nothing in TestComplete's Finally block.
	''' </summary>
	Dim presentation As Presentation = Nothing
	''' <summary>
	''' Background value that slides 2 onward must still have; on slide 1 the same value means the
	''' background was left untouched.
	''' </summary>
	Const INITIAL_COLOR As Int32 = &HFFFFFF 'Blanc arrière plan	
	''' <summary>
	''' Background value that slide 1 must end up with; the slide master and slide 1's layout must
	''' not have it.
	''' </summary>
	Const NEW_COLOR As Int32 = &HFCF5DF 'Nouvelle couleur arrière plan
	#End Region

	#Region "Propriétés"

	''' <summary>
	''' Retourne l'identifiant unique de chaque unité
	''' </summary>
	''' <value>Une System.Guid</value>
	Public Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property


	''' <summary>
	''' Re-types the base class's pioPaths as the PowerPoint component Paths, so the code here can
	''' use its members, such as SourceFilePath, TemplateFolder and the Paths(Resources) indexer for
	''' the working folder.
	''' </summary>
	Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
		Get
			Return MyBase.pioPaths
		End Get
		Set
			MyBase.pioPaths = value
		End Set
	End Property

	#End Region

	#Region "PreInit"
	''' <summary>
	''' Méthode PreInit
	''' </summary>
	''' <returns> Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' The checks run in a fixed order, and each one that is not Ok is returned to the caller
		' before any later step runs.
		Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
		Try
			Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			res = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If res.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return res
			End If

			res = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If res.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return res
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

			' These saved settings are passed to Init and then to TestComplete, which uses them to
			' restore the application; PreInit must therefore succeed before either of those runs.
			Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

			'Final Tasks 
			res = My.Component.PreInit.FinalTasks(Me.Resources)
			If res.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return res
			End If

		Catch ex1 As WindowsApplicationException
			' The exception is already in the plugin's own type, so it is rethrown as it is rather
			' than wrapped a second time.
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw

		Catch ex As Exception
			' Any other failure is wrapped with the original exception kept as the inner exception
			' and tagged with the PreInit error number, so callers only ever see
			' WindowsApplicationException.
			Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			ex1.ErrorNumber = enuExceptionNumber.AU2x6501_PreInit_Error
			Trace.TraceError("Error : " & ex1.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw ex1
		End Try
		Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Reached only when every check returned Ok; the base class then gives the final
		' ReadyState.
		Return MyBase.PreInit()
	End Function
	#End Region

	#Region "Init"
	''' <summary>
	''' Méthode Init
	''' </summary>
	''' <returns>Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function Init() As TelbeFen.Mediaplus.client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(me.GetType().ToString(), "Init")
		Dim objFileInfo As FileInfos = Nothing
		Dim objFolderInfo As FolderInfos = Nothing
		Try
			' If the shared initialisation is not Ok, nothing is copied or opened and its state is
			' returned.
			Dim res As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "Init")
				Return res
			End If

			' Describes one copy job: files move from the component's source path into the working
			' folder returned by Paths(Resources).
			objFolderInfo = New FolderInfos
			' FIchier source
			objFolderInfo.SourceFolder = Me.Paths.SourceFilePath

			' Dossier destinaire
			objFolderInfo.DestinationFolder = Me.Paths(Me.Resources)

			' Fichers a copier
			objFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			' Only one source/destination pair is queued, and the file it names under
			' File_DestinationName_1 is the one opened just below.
			objFolderInfo.FileInfosList.Add(objFileInfo)

			' Copy os files
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfo, False)

			' The application is brought to the front before the copied file is opened in it.
			My.Component.ApplicationManager.Application.Activate()

			'On ouvre le fichier de travail
			Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			'Agrandit la fenêtre de l'application
			If Not Me.presentation Is Nothing Then
				' The window is maximised only when Open returned a presentation; otherwise this
				' step is skipped.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
			End If

			' Sauvegarde des paramétres présentation 
			My.Component.Init.SaveParamPresentation(userParameters)

			' final tasks
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(me.GetType().ToString(), "Init")
			Throw

		Catch ex1 As Exception
			Dim ex2 As WindowsApplicationException
			ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex1)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6501_Init_Error
			Trace.TraceError("Error : " & ex2.ToString())
			Tracehelp.FinTrace(me.GetType().ToString(), "Init")
			Throw ex2

		Finally
			' Releases the local copy descriptors whether Init succeeds or throws.
			objFolderInfo = Nothing
			objFileInfo = Nothing
		End Try

		Tracehelp.FinTrace(me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function
	#End Region

	#Region "InitComplete"

	''' <summary>
	''' Méthode InitComplete
	''' </summary>
	''' <returns>Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(me.GetType().ToString(), "InitComplete")
		Try
			' Works on the presentation opened by Init, which must have set the field before this
			' call.
			My.Component.InitComplete.CommonTasks(presentation)
			' Switches to Normal view on slide 1, the slide that Test grades first.
			My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
			' Runs the ribbon's FileSave command so the prepared state of the working file is
			' written to disk before the user starts.
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			Dim res As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
			If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "InitComplete")
				Return res
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(me.GetType().ToString(), "InitComplete")
			Throw

		Catch ex1 As Exception
			Dim ex2 As WindowsApplicationException
			ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex1)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6501_Initcomplete_Error
			Trace.TraceError("Error : " & ex2.ToString())
			Tracehelp.FinTrace(me.GetType().ToString(), "InitComplete")
			Throw ex2

		End Try
		Tracehelp.FinTrace(me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function
	#End Region

	#Region "PreTest"

	''' <summary>
	''' Méthode PreTest
	''' </summary>
	''' <returns>Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim cMasterCustomLayout As CustomLayout
		' Helper object used only to look up the layout that CheckMask checks; it is released in
		' Finally.
		Dim commontools As Tools.Common = New Tools.Common()
		Tracehelp.DebutTrace(me.GetType().ToString(), "PreTest")
		Try
			Dim ret As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

			' Brings the application forward before the presentation is looked up and checked.
			My.Component.ApplicationManager.Activate(False)

			' Looks up the working file named by File_DestinationName_1 in the working folder; a
			' non-Ok state stops PreTest before the presentation is touched.
			ret = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, (Resources).GetStringValue("File_DestinationName_1"))
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

			ret = My.Component.PreTest.IsPresentationActive(Resources, presentation)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

			' Vérif du Tag du fichier
			ret = My.Component.PreTest.TagOk(Resources, presentation)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

			' Slide check called with the value 5; if it is not Ok, the layout and mask checks
			' below never run.
			ret = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If
			' Resolves a custom layout from the name of slide 1's layout, so CheckMask looks at
			' the layout slide 1 actually uses.
			cMasterCustomLayout = commontools.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1)

			' Ends PreTest early when the user has recoloured the master or the layout instead of
			' slide 1.
			ret = CheckMask(Resources, presentation, cMasterCustomLayout)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

			'Final Tasks 
			ret = My.Component.PreTest.FinalTasks(Resources)
			If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
				Return ret
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
			Throw

		Catch ex1 As Exception
			Dim ex2 As WindowsApplicationException
			ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex1)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6501_PreTest_Error
			Trace.TraceError("Error : " & ex2.ToString())
			Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
			Throw ex2

		Finally
			commontools = Nothing
			cMasterCustomLayout = Nothing
		End Try

		Tracehelp.FinTrace(me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	#End Region

	#Region "Test"

	''' <summary>
	''' Méthode Test
	''' </summary>
	''' <param name="result">Résultats du test réalisé</param>
	''' <returns>Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(me.GetType().ToString(), "Test")
		' A fresh Result is assigned before any check, so the ByRef argument never keeps a score
		' from an earlier call.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
		' Slide 1 is classified first and the first failing case returns at once, with score 0 and
		' a specific message key. Solid INITIAL_COLOR gives D, any other solid colour except
		' NEW_COLOR gives C, and a fill that is not solid gives B.
		Try
			'Teste la présence d'une seul couleur de fond
			If presentation.Slides(1).Background.Fill.Type = MsoFillType.msoFillSolid Then
				' For example, an untouched slide 1 still holds INITIAL_COLOR and so returns D,
				' meaning the background was never changed.
				If presentation.Slides(1).Background.Fill.ForeColor.RGB = INITIAL_COLOR Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_D")
					Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Html_Response_D")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				ElseIf presentation.Slides(1).Background.Fill.ForeColor.RGB <> NEW_COLOR Then
					' A solid colour that is neither the initial nor the target value still means
					' the colour was changed, but to the wrong one.
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Html_Response_C")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			End If
			' Reached only when slide 1 is solid NEW_COLOR or not solid; in the not-solid case,
			' such as a gradient or picture fill, message B is returned.
			If presentation.Slides(1).Background.Fill.Type <> MsoFillType.msoFillSolid Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			'Teste si le fond des autres slides est modifié				
			For i As Integer = 2 To presentation.Slides.Count
				' Slides 2 through Count must keep a solid INITIAL_COLOR fill, and any change to
				' them returns message A. With a single slide the loop does not run.
				If presentation.Slides(i).Background.Fill.Type <> MsoFillType.msoFillSolid Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_A")
					Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Html_Response_A")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				ElseIf presentation.Slides(i).Background.Fill.ForeColor.RGB <> INITIAL_COLOR Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_A")
					Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Html_Response_A")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next

			' Full score only when slide 1 is solid NEW_COLOR and every other slide is unchanged.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(me.GetType().ToString(), "Test")
			Throw

		Catch ex1 As Exception
			Dim ex2 As WindowsApplicationException
			ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex1)
			ex2.ErrorNumber = enuExceptionNumber.AU2x6501_Test_Error
			Trace.TraceError("Error : " & ex2.ToString())
			Tracehelp.FinTrace(me.GetType().ToString(), "Test")
			Throw ex2

		End Try
		Tracehelp.FinTrace(me.GetType().ToString(), "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function
	#End Region

	#Region "TestComplete"

	''' <summary>
	''' Méthode TestComplete
	''' </summary>
	''' <returns>Une valeur de type TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState</returns>
	''' <remarks></remarks>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
	Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(me.GetType().ToString(), "TestComplete")
		Try
			'Ajout d'intelligence
			Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

			' A non-Ok common-task state skips the normal shutdown below; the application settings
			' are still restored before that state is returned.
			If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' The extra close step depends on the state being None; any other non-Ok state
				' goes straight to the restore below.
				If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

					' Only a CheckFails state closes the working-folder files here; if that
					' close fails, the application parameters are restored and the method returns
					' at once.
					Dim readyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

					If readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
						Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
						Return readyState2
					End If
				End If

				' Restores the application settings saved in PreInit, and the early state is then
				' returned.
				My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
				Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
				Return state
			End If

			' Restore the saved parameters of presentation
			My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

			'Fermeture de l'unité
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Close all otther ppt file (excepts template files)
			state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' A non-Ok state here returns before the application settings are restored or the
			' working folders are closed.
			If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
				Return state
			End If

			' Restore the saved parameters of application
			My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

			' Close all files in working folders
			state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			' Working and template folders are passed together, so this step follows the
			' application restore above.
			If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
				Return state
			End If

			'Quitte l'application si lAPP n'est pas visible     
			My.Component.TestComplete.QuitAppForHiddenPresentation()

			' Final tasks
			state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
			If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
				Return state
			End If

		Catch ex1 As WindowsApplicationException
			Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
			Throw

		Catch ex2 As Exception
			Dim ex3 As WindowsApplicationException
			ex3 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex2)
			ex3.ErrorNumber = enuExceptionNumber.AU2x6501_TestComplete_Error
			Trace.TraceError("Error : " & ex3.ToString())
			Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
			Throw ex3
		Finally
			' Clears the shared presentation on every exit, whether the method returns early or
			' throws, so no later step reuses a closed file.
			presentation = Nothing
		End Try
		Tracehelp.FinTrace(me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function
	#End Region

	#Region "CheckMask"

	''' <summary>
	''' Cette fonction vérifie si un mast est présent ou pas
	''' </summary>
	''' <param name="resources">Le manager de Resources</param>
	''' <param name="presentation">Power point</param>
	''' <param name="customLayout">Le mast du slide</param>
	''' <returns>Un AssignedUnit.ReadyState</returns>
	Private Function CheckMask(resources As V1.ResourceManager, presentation As Presentation, customLayout As CustomLayout) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		'Les Msgbox
		Dim oMsgbx As V1.Forms.MessageBoxContent = New V1.Forms.MessageBoxContent()
		' The warning box is filled in before the checks and attached to both results; only the
		' ShowDialogAndStartAgain state asks for it to be shown.
		Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckMask")
		Try
			'Message d'avertissement
			With oMsgbx
				.Message = resources.GetStringValue("General_Message_N")
				.Title = resources.GetStringValue("MessageBox_Title_Warning")
				.Buttons = MessageBoxButtons.OK
				.Icon = MessageBoxIcon.Exclamation
			End With
			'Teste si l'utilisateur a modifié le fond du masque
			Dim masterIsFull As Integer = If((presentation.SlideMaster.Background.Fill.Type <> MsoFillType.msoFillSolid OrElse presentation.SlideMaster.Background.Fill.ForeColor.RGB <> NEW_COLOR), 0, 1)
			' Each of these flags is 1 only when that background is solid NEW_COLOR. For example,
			' a master with a gradient gives 0, and a layout filled with NEW_COLOR gives 1.
			Dim customLayoutIsFull As Integer = If((customLayout.Background.Fill.Type <> MsoFillType.msoFillSolid OrElse customLayout.Background.Fill.ForeColor.RGB <> NEW_COLOR), 0, 1)
			' Bitwise Or of the two 0/1 flags, read as a Boolean: 0 Or 1 gives 1, which is True,
			' so the target colour on either the master or the layout is enough to reject.
			If (masterIsFull Or customLayoutIsFull) Then
				'Message d'avertissement
				Tracehelp.FinTrace(me.GetType().ToString(), "CheckMask", "ShowDialogAndStartAgain")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgbx)
			End If
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask", "OK")
			' Neither background holds the target colour, so PreTest goes on to its final tasks.
			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, oMsgbx)

		Catch wae As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask")
			Throw

		Catch Ex As Exception
			Dim AutreException As WindowsApplicationException
			AutreException = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", Ex)
			AutreException.ErrorNumber = enuExceptionNumber.AU2x6501_CheckMask_Error
			Trace.TraceError("Error : " & AutreException.ToString())
			Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask")
			Throw AutreException

		End Try

	End Function
	#End Region

	#Region "Exceptions"

	''' <summary>
	''' Error numbers written to ErrorNumber on wrapped exceptions, one for each lifecycle phase
	''' plus CheckMask, in consecutive order, so a logged number identifies the phase where the
	''' failure happened.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU2x6501_PreInit_Error = 22493343
		AU2x6501_Init_Error = 22493344
		AU2x6501_Initcomplete_Error = 22493345
		AU2x6501_PreTest_Error = 22493346
		AU2x6501_Test_Error = 22493347
		AU2x6501_TestComplete_Error = 22493348
		AU2x6501_CheckMask_Error = 22493349
	End Enum

	#End Region

End Class
