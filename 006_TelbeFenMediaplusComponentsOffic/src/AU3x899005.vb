Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component

Friend Class AU3x899005
	Inherits AssignedUnitModel

#Region "protected properties"

	Public Overrides ReadOnly Property Type() As enuAuType
		Get
			Return enuAuType.Html
		End Get
	End Property

	Public Overloads Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Shadows re-types the base pioPaths as Component.Paths. CType throws if the base holds
	''' any other Paths type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(MyBase.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property

	Private Enum enuExceptionNumber
		''' <summary>
		''' The members below take consecutive values, so Init_Error is 74522344 and
		''' TestComplete_Error is 74522348. Inserting a member shifts every number after it.
		''' </summary>
		AU3x899005_PreInit_Error = 74522343
		AU3x899005_Init_Error
		AU3x899005_InitComplete_Error
		AU3x899005_PreTest_Error
		AU3x899005_Test_Error
		AU3x899005_TestComplete_Error
	End Enum

#End Region

#Region "public methods"

	Public Overrides Function PreInit() As ReadyState

		Dim tioTools As New Tools.Common
		DebutTrace(Me.GetType.ToString, "PreInit")

		Try

			'recuperer l'url de l'index.htm et initialiser le conteneur html
			Dim tioReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(tioTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)
			' A non-Ok state is returned as is, so InitHtmlContainer and MyBase.PreInit are
			' skipped.
			If tioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreInit")
				Return tioReadyState
			End If

			ApplicationManager.InitHtmlContainer(Resources.Title)

		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "PreInit")
			' Throw with no argument keeps the original stack trace.
			Throw
		Catch tioEx As Exception
			' Any other exception is wrapped with this phase's error number and logged once
			' here before being rethrown.
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_PreInit_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw tioEx2
		End Try
		FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit

	End Function

	Public Overrides Function Init() As ReadyState

		Dim tioCopyInfos As FolderInfos
		Dim tioFileInfos As FileInfos
		Dim tioTools As New Tools.Common
		DebutTrace(Me.GetType.ToString, "Init")

		Try

			'-Copier l'animation flash vers le dossier de travail

			tioCopyInfos = New FolderInfos

			tioCopyInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
			' The destination is a subfolder of the working folder named by Var_MES_Reference,
			' the same segment used in the index URL. TestComplete empties the whole working
			' folder afterwards.
			tioCopyInfos.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

			tioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

			tioCopyInfos.FileInfosList.Add(tioFileInfos)

			FileSystem.FileCopy(tioCopyInfos)

			'-Décompresser l'animation flash sur le dossier de travail
			FileSystem.ExtractFile(Path.Combine(tioCopyInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), tioCopyInfos.DestinationFolder, True)

			' - appeler la méthode SetContentPath du conteneur html pour définir le chemin de ressources de l'AU
			ApplicationManager.HtmlContainer.SetContentPath(tioTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))


		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch tioEx As Exception
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_Init_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "Init")
			Throw tioEx2
		Finally
			' Runs on both the success path and the error paths.
			tioCopyInfos = Nothing
			tioFileInfos = Nothing
			tioTools = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init

	End Function

	Public Overrides Function InitComplete() As ReadyState

		DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			'Rien à faire ici

		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch tioEx As Exception
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_InitComplete_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw tioEx2
		End Try
		FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete

	End Function

	Public Overrides Function PreTest() As ReadyState

		DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			'Rien à faire ici

		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch tioEx As Exception
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_PreTest_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw tioEx2
		End Try
		FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest

	End Function

	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

		DebutTrace(Me.GetType.ToString, "Test")

		Try

			' Because result is ByRef, the caller receives this new object, whatever it passed
			' in.
			result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

			'récupérer le score et le message du test
			result.Score = If(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), 100, 0)
			Dim tioNoCheck As Boolean = (result.Score <> 100) AndAlso ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck")
			Dim tiostrItemsLists As String
			' A pass lists the checked items. A fail lists the items not checked, and only
			' those lists go through HtmlEncode before being put into the message.
			If result.Score = 100 Then
				tiostrItemsLists = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), tiostrItemsLists)
			Else
				tiostrItemsLists = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
				' The NoCheck variable picks between response A and response B for a failed
				' attempt.
				If tioNoCheck Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(tiostrItemsLists))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(tiostrItemsLists))
				End If
			End If

		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch tioEx As Exception
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_Test_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "Test")
			Throw tioEx2
		End Try
		' Unlike the other phases, Test returns its own Ok state and does not call
		' MyBase.Test.
		FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	Public Overrides Function TestComplete() As ReadyState

		Dim tioMsgBoxContent As New MessageBoxContent
		DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			' Any failure while closing the window or emptying the working folder becomes a
			' warning dialog rather than an exception. In that case CloseHtmlContainer and
			' MyBase.TestComplete are not reached.
			Try

				' The explorer window is closed before the folder is emptied, and both steps
				' share the warning path below.
				My.Component.TestComplete.CloseExplorerWindow(Resources)
				' - vider le répertoire de travail
				FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

			Catch tioEx As Exception
				'affichage d'un message d'erreur en cas de problème de suppression de fichiers
				tioMsgBoxContent.Message = Resources.GetStringValue("General_Message_AP")
				tioMsgBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
				tioMsgBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
				tioMsgBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

				FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
				' The failure is reported only as a warning with an OK button, and the phase
				' does not throw.
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, tioMsgBoxContent)
			End Try

			' Reached only when the window was closed and the working folder was emptied
			' without error.
			ApplicationManager.CloseHtmlContainer()

		Catch tioEx As WindowsApplicationException
			' on conserve l'exception originale plutot que de créer un nouvelle instance
			' puisque le logging de l'erreur est déjà effectué à la source
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch tioEx As Exception
			Dim tioEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, tioEx)
			tioEx2.ErrorNumber = enuExceptionNumber.AU3x899005_TestComplete_Error
			Trace.TraceError("Error : " & tioEx2.ToString)
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw tioEx2
		End Try

		FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function

#End Region

End Class
