Imports System.IO
Imports Microsoft.Office.Interop
Imports TelbeFen.Common
Imports System.Threading
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Runs one exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. userParameters, dateInit and presentation carry state from one phase to the
''' next.
''' </summary>
Friend Class AU2x8108
	Inherits AssignedUnitModel

#Region "Declaration of variable"
	''' <summary>
	''' UserParameters
	''' </summary>
	Dim userParameters As Tools.UserParameters

	''' <summary>
	''' dateInit
	''' </summary>
	''' <remarks>Date d'initialisation</remarks>
	Dim dateInit As Date

	''' <summary>
	''' Les exceptions sont préfixées par le numéro d'unité d'apprentissage soit 74531472 pour 2x8108
	''' </summary>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' Each phase adds its own offset to the unit prefix, from 74531472 for PreInit up to
		''' 74531477 for TestComplete. A new phase must take the next free number.
		''' </summary>
		AU2x8108_preinit_error = 74531472
		AU2x8108_init_error = 74531473
		AU2x8108_initcomplete_error = 74531474
		AU2x8108_pretest_error = 74531475
		AU2x8108_test_error = 74531476
		AU2x8108_testcomplete_error = 74531477
	End Enum

       ''' <summary>
       ''' This is set by Init and read by InitComplete. It stays Nothing when openFile returns
       ''' nothing, and TestComplete clears it on every exit.
       ''' </summary>
       Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Attributs"
	''' <summary>
	''' Guid
	''' </summary>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Paths
	''' </summary>
	''' <remarks>propriété pour acéder aux répertoires utiles du document</remarks>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' CType throws if pioPaths holds an object that is not a Component.Paths. Shadows
			' hides the base member only when it is accessed through this type.
			Return CType(MyBase.pioPaths, Component.Paths)
		End Get

		Set(ByVal theNewPaths As Component.Paths)
			MyBase.pioPaths = theNewPaths
		End Set
	End Property
#End Region

#Region "Méthodes/Événements"
	''' <summary>
	''' Initiates the PreInit process.
	''' This procedure is the first one that will be called by application whether the component is already initialized or not
	''' </summary>
	''' <returns>Returns ReadyState enumeration with the PreInit status</returns>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

			'vérification de la présence de PowerPoint sur le poste
			result = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return result

			End If

			result = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return result

			End If

			My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Paths, Nothing)

			'enregistrement des param courants de l'application
			userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

			result = My.Component.PreInit.FinalTasks(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return result

			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_preinit_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw applicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
		' The base PreInit is reached only when every check returned ENABLED.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Initiates the Init process
	''' This procedure will be called one time at the beginning of the component lifetime
	''' </summary>
	''' <returns>Returns ReadyState enumeration with the Init status</returns>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim file As Client.Plugin.Base.Component.FileInfos
		Try
               Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

               'save files in jalralor folders:
			result = My.Component.Init.CommonTasks(MyBase.Resources, Paths)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "Init")
				Return result
			End If

               '#Region "Copy files"
               Dim jalralorFolder As New Client.Plugin.Base.Component.FolderInfos
               jalralorFolder.SourceFolder = Paths.SourceFilePath
               jalralorFolder.DestinationFolder = Paths.WorkingFolder(Resources)
               ' The source and destination names come from resources. Test rebuilds the
               ' destination path from the same File_DestinationName_1 key.
               file = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               jalralorFolder.FileInfosList.Add(file)
               Client.Plugin.Base.Component.FileSystem.FileCopy(jalralorFolder, False)
               '#End Region

               'open the working file
               My.Component.ApplicationManager.Application.Activate()

               ' openFile takes the resource key, not the file name.
               presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
			' The window is maximized only when the presentation opened. A Nothing
			' presentation is still passed to InitComplete.
			If presentation IsNot Nothing Then
                   'affichage de la fenêtre powerpoint à l'utilisateur
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If


			'sauvegarde et réinitialisation des params de la présentation de travail
			My.Component.Init.SaveParamPresentation(userParameters)

			'final tasks:
			My.Component.Init.FinalTasks(Resources, Paths, userParameters)

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_init_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw applicationException

		Finally
			file = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "Init")
		' The base Init is reached only when CommonTasks returned ENABLED.
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Initiates the InitComplete process
	''' This procedure will be called one time at the beginning of the component lifetime
	''' </summary>
	''' <returns>Returns ReadyState enumeration with the InitComplete status</returns>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
               ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
               'activating and maximizing the slide show view 
               My.Component.InitComplete.CommonTasks(presentation)

               'activating the current slide
               My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

               'enabling trwarning on save
               My.Component.InitComplete.testSave = False

               'save the current date of the work file
			dateInit = Now

               Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Paths)
               If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return result
			End If

           Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_initcomplete_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw applicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' Initiates the PreTest process.
	''' This procedure will be called many time following after a fail result of the Test procedure
	''' </summary>
	''' <returns>Returns ReadyState enumeration with the PreTest status</returns>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return result
			End If

			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			My.Component.ApplicationManager.Activate(False)


			result = My.Component.PreTest.FinalTasks(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return result
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_pretest_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw applicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Initiates the Test process.
	''' This procedure will be called in many times for evaluating the current state of the component. The result ReadyState enumeration must be filled by "Test in progress" if the component is alway processing the test and "test" "Ok" or "Ko" if the test is finished.
	''' </summary>
	''' <param name="result">Result object must contains the score and message (html) to display in the interface</param>
	''' <returns>Returns ReadyState enumeration with the Test status</returns>
	Public Overrides Function Test( _
	 ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

		' The result is replaced on every call so that a score from an earlier attempt never
		' carries over into this one.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()

		Try
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			'Ok si fichier de sortie modifiéet :
			'Sinon html expliquant ce quil faut relire sur la page du cours

			Dim filedestinationpath As String = Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))

               ' The learner passes only if the working file was written strictly after dateInit.
               ' A timestamp equal to dateInit counts as not saved. InitComplete must run before
               ' this, because until then dateInit holds its default value.
               If FileDateTime(filedestinationpath) <= dateInit Then
                   'identifies the evaluation result
                   result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
				' A failed check still returns ENABLED. The outcome is carried only by
				' result.Score and result.Message, so PreTest and Test can run again.
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'identifies the evaluation result
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_test_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw applicationException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Initiates the TestComplete process
	''' This procedure will be called one time at the end of the component lifetime by application (Test is OK) or by user action (X button or Exit command)
	''' </summary>
	''' <returns>Returns ReadyState enumeration with the TestComplete status</returns>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				' Files in the working and template folders are closed only when the state is
				' CLOSED. Any other state that is not ENABLED skips closing but still restores
				' the application parameters below.
				If (result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
					'ferme tous les fichiers des dossiers Jalralor
					Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), MyBase.Resources)

					' A failed close restores the application parameters before its state is
					' returned.
					If (closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return closeResult
					End If
				End If

				'restoration des params de l'utilisateur
				My.Component.TestComplete.RestoreParamApplication(userParameters)

				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return result
			End If

			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			'restoration des params de la présentation
			My.Component.TestComplete.RestoreParamPresentation(userParameters)
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			'ferme tous les fichiers ouverts par l'utilisateur
			result = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return result
			End If

			'restoration des params de l'utilisateur
			My.Component.TestComplete.RestoreParamApplication(userParameters)

			'ferme tous les fichiers des dossiers Jalralor
			result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), MyBase.Resources)
			If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return result
               End If
               ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

               ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
               My.Component.TestComplete.QuitAppForHiddenPresentation()

               ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
               result = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)
               If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return result
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As System.Exception
			Dim applicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			applicationException.ErrorNumber = AU2x8108.enuExceptionNumber.AU2x8108_testcomplete_error
			Trace.TraceError("Error : " & applicationException.ToString())
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw applicationException

		Finally
               ' This runs on every exit, including the early returns and the rethrows, so
               ' presentation never keeps a closed presentation.
               presentation = Nothing
           End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' The base TestComplete is reached only when every step above returned ENABLED.
		Return MyBase.TestComplete()
	End Function
#End Region
   End Class
