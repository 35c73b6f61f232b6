Imports System.Windows.Forms
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component

Friend Class AU2x899006
	Inherits AssignedUnitModel

	Dim Common As New Tools.Common

#Region " General "

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Récupère le type de l'AU.
	''' </summary>
	''' <value>Html, Web ou Animation flash.</value>
	''' <returns>
	''' Html	: retourne l'enumération "enuAuType.Html".
	''' Web		: retourne l'enumération "enuAuType.Web".
	''' Animation	: retourne l'enumération "enuAuType.Animation".
	''' </returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
		Get
			' Reported as Html because the animation is shown through the HTML container page.
			Return enuAuType.Html
		End Get
	End Property

#End Region

#Region " Enumerations "

	''' <summary>
	''' Error numbers start at 74532273 and count up one per phase: preinit 74532273, init
	''' 74532274, initcomplete 74532275, pretest 74532276, test 74532277, testcomplete 74532278.
	''' Each phase's catch tags its wrapped exception with its own number.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		''' <summary>
		''' Erreur durant la phase de pré - initialisation.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_preinit_error = 74532273

		''' <summary>
		''' Erreur durant la phase d'initialisation.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_init_error

		''' <summary>
		''' Erreur durant la phase de post - initialisation.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_initcomplete_error

		''' <summary>
		''' Erreur durant la phase de pré-test.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_pretest_error

		''' <summary>
		''' Erreur durant la phase de test.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_test_error

		''' <summary>
		''' Erreur durant la phase de post-test.
		''' </summary>
		''' <remarks></remarks>
		AU2x899006_testcomplete_error
	End Enum

#End Region

#Region " GUID Management "

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

#End Region

#Region " Properties "

	''' <summary>
	''' The base field pioPaths is reused under the narrower Component.Paths type. The getter's
	''' CType fails if pioPaths holds another Paths type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(Me.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
		End Set
	End Property

#End Region

#Region " Init "

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Méthodes qui permet de définir des actions qui doivent être traitées
	'''     avant l'initialisation de l'applicatif présent dans l'AU.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			'Vérifie la présence des fichiers HTML
			Dim objReadyState As AssignedUnit.ReadyState
			' The page is checked at BaseAnimatedAusUri / Var_MES_Reference /
			' HtmlContainer_FileName_MES before the HTML container is created.
			objReadyState = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
			' When the HTML page is missing, its ReadyState is returned at once. The container
			' is not initialized and MyBase.PreInit is not called.
			If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return objReadyState
			End If

			'Initialisation du Container de l'Html
			ApplicationManager.InitHtmlContainer(Me.Resources.Title)
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_preinit_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

			Throw windowsAppException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

		Return MyBase.PreInit()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Méthode qui permet d'effectuer les différentes actions dans le cadre de l'initialisation de la classe.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function Init() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

		Dim objFoldersInfos As PluginComponent.FolderInfos
		Dim objFileInfos As PluginComponent.FileInfos

		Try
			objFoldersInfos = New PluginComponent.FolderInfos
			objFoldersInfos.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
			' The destination subfolder is named by Var_MES_Reference, the same key used as
			' the URL segment at which the page is checked and loaded.
			objFoldersInfos.DestinationFolder = System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

			'Copie + Extraction du fichier pour pouvoir le trouver dans la Correction
			objFileInfos = New PluginComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			objFoldersInfos.FileInfosList.Add(objFileInfos)

			PluginComponent.FileSystem.FileCopy(objFoldersInfos, False)

			'Extraction du fichier
			PluginComponent.FileSystem.ExtractFile(System.IO.Path.Combine(objFoldersInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), objFoldersInfos.DestinationFolder, True)

			'Positionne l'URI du fichier HTML pour l'initialisation du WebBrowser
			ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_init_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "Init")

			Throw windowsAppException

		Finally
			' This runs on success and on failure alike.
			objFoldersInfos = Nothing
			objFileInfos = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Cette méthode permet d'intégrer toutes les actions à effectuer avant que
	'''     l'AU ne soit affichée à l'utilisateur.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			My.Component.InitComplete.testSave = False
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_initcomplete_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

			Throw windowsAppException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete()
	End Function

#End Region

#Region " Test "

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Cette méthode permet d'intégrer toutes les actions à effectuer avant de lancer la procédure de correction.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

		' PreTest adds nothing of its own. It only traces and defers to the base class.
		Try
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_pretest_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

			Throw windowsAppException
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest()

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''		Cette méthode permet d'effectuer les actions de la procédure de correction.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

		Try
			' Result is ByRef, so the caller already holds this new empty Result even if
			' reading the animation's variables throws below. The score is all or nothing: the
			' "Bravo" variable gives 100 when true and 0 otherwise, with no partial credit. A
			' value that CBool cannot convert ends up as test_error.
			result = New AssignedUnit.Result
			'Calcul du score final
			result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New [Object]() {"Bravo"})), 100, 0)
			' Récupération des variables Flash
			Dim NoCheck As Boolean = (result.Score <> 100) AndAlso CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New [Object]() {"NoCheck"}))
			' NoCheck is read only when the score is not 100, since only the failing branch
			' uses it, to pick Response A over Response B.
			Dim Message As String
			If result.Score = 100 Then
				Message = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New [Object]() {"ItemsChecked"}).ToString()
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), Message)
			Else
				' On failure, the list of unchecked items is HTML-encoded before it goes into
				' the feedback message.
				Message = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New [Object]() {"ItemsNotChecked"}).ToString()
				If NoCheck Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(Message))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(Message))
				End If
			End If

		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_test_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "Test")

			Throw windowsAppException
		End Try

		' Test returns Ok itself and does not call MyBase.Test, unlike the other phases.
		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''		Cette méthode permet d'intégrer toutes les actions à effectuer après la
	'''		fin de la procédure de correction de l'AU.
	''' </summary>
	''' <returns>Retourne un ReadyState</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		' The content is filled only when cleanup fails, and is then handed back with
		' ManualWorkActionNeeded.
		Dim ObjMessageBoxContent As New MessageBoxContent

		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			' The inner catch swallows any cleanup failure. It asks for manual action through
			' a warning box instead of raising testcomplete_error. In that case
			' CloseHtmlContainer is skipped.
			Try
				My.Component.TestComplete.CloseExplorerWindow(Resources)
				'Efface le contenu du répertoire crée pour les HTML
				PluginComponent.FileSystem.EmptyTheFolder(Paths(Resources))
			Catch ex As Exception
				ObjMessageBoxContent.Message = Me.Resources.GetStringValue("General_Message_AP")
				ObjMessageBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
				ObjMessageBoxContent.Buttons = MessageBoxButtons.OK
				ObjMessageBoxContent.Icon = MessageBoxIcon.Warning
				Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
				Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, ObjMessageBoxContent))
			End Try

			' This is reached only after cleanup succeeded. An error here goes to the outer
			' catch and gets testcomplete_error.
			ApplicationManager.CloseHtmlContainer()
		Catch ex As WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception

			Dim windowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

			windowsAppException.ErrorNumber = enuExceptionNumber.AU2x899006_testcomplete_error

			Trace.TraceError("Error : " & windowsAppException.ToString())

			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

			Throw windowsAppException

		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

		Return MyBase.TestComplete()
	End Function

#End Region

End Class
