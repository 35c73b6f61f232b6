' Runs one HTML-based assigned unit through the engine's lifecycle overrides. PreInit checks that
' the container page exists under the base animated URI and opens the HTML container. Init copies
' and extracts the animation file into the working folder and points the container at the same
' page. Test reads variables from the embedded "flash" object to set a score and a message.
' TestComplete closes the reader window, empties the working folder and closes the container.
' Every phase traces its entry and exit, rethrows a WindowsApplicationException unchanged, and
' wraps any other exception with that phase's number from the private enum.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.ResourceManager
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x899012
	Inherits AssignedUnitModel

#Region "Properties"

	Public Overrides ReadOnly Property Type As enuAuType
		Get
			Return enuAuType.Html
		End Get
	End Property

	Public Overrides ReadOnly Property Guid As Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths member and reads and writes pioPaths, so the source folder, working
	''' folder and base URI used in PreInit, Init and TestComplete all come from whatever was last
	''' assigned here.
	''' </summary>
	Protected Shadows Property Paths As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region "Method overrides"

	''' <summary>
	''' Préinitialisation  : 
	''' - Vérification de l'existence du fichier html (actif X)
	''' </summary>
	''' <remarks>Appel de la méthode  au démarage du moteur MES</remarks>
	Public Overrides Function PreInit() As ReadyState
		Dim oReadyState As ReadyState
		Dim oObjCommon As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
		Try
			' The page URL is built from the base animated URI, the MES reference and the
			' container file name. Init builds the same three parts again for SetContentPath, so a
			' change to one must be matched in the other.
			oReadyState = My.Component.PreInit.IsHtmlFileExist(oObjCommon.CombineUrl(
					Paths.BaseAnimatedAusUri, _
					Resources.GetStringValue("Var_MES_Reference"), _
					Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), _
					Resources)
			' Any state other than Ok goes straight back to the caller, so neither the container
			' initialisation nor the base PreInit runs.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If
			'Initialisation du conteneur html
			My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw
		Catch oEx As Exception
			' Any unexpected failure, including one from InitHtmlContainer, is wrapped here so the
			' caller only ever receives a WindowsApplicationException.
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
				Me.GetType().ToString(), oEx)
			' The number marks the phase, so callers can tell a PreInit failure from the same
			' wrapper raised by another phase.
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_PreInit_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw oWrapException
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Only reached when the page check returned Ok and the container was initialised.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Initialisation : 
	''' - Copie des fichiers animations nécessaires
	''' - Initialisation du conteneur html
	''' </summary>
	Public Overrides Function Init() As ReadyState
		Dim oFolders As FolderInfos
		Dim oFiles As FileInfos
		Dim oObjCommon As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
		Try
			'Copie du conteneur html
			oFolders = New FolderInfos()
			' The source is the Anims subfolder of the source path. The destination ends in the
			' same MES reference segment that the container URL uses.
			oFolders.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
			oFolders.DestinationFolder = IO.Path.Combine(Paths.WorkingFolder(Resources), _
				Resources.GetStringValue("Var_MES_Reference"))

			oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue(
				"File_DestinationName_1"))
			oFolders.FileInfosList.Add(oFiles)
			' The listed file is copied first and then extracted. The extraction reads the file in
			' the source folder, not the copy, and writes into the destination folder.
			FileSystem.FileCopy(oFolders)
			FileSystem.ExtractFile(IO.Path.Combine(oFolders.SourceFolder, Resources.GetStringValue(
			"File_SourceName_1")), oFolders.DestinationFolder, True)

			'Initialisation du conteneur html
			My.Component.ApplicationManager.HtmlContainer.SetContentPath(oObjCommon.CombineUrl(
				Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), _
				Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw
		Catch oEx As Exception
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase d'initialisation de la classe : " &
				Me.GetType().ToString(), oEx)
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_Init_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw oWrapException
		Finally
			' Runs on every exit, including the rethrow paths, so the locals are released whether
			' Init succeeds or fails.
			oFolders = Nothing
			oFiles = Nothing
			oObjCommon = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Finalisation
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
		' The try block is empty, so this phase only traces and then returns whatever the base
		' InitComplete returns. PreTest follows the same pattern.
		Try

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw
		Catch oEx As Exception
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase d'initialisation de la classe : " & _
				Me.GetType().ToString(), oEx)
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_InitComplete_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw oWrapException
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
		Try

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw
		Catch oEx As Exception
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase de pré-test de la classe : " & _
				Me.GetType().ToString(), oEx)
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_PreTest_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw oWrapException
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	Public Overrides Function Test(ByRef result As Result) As ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
		Try
			'Récupération du résultat
			result = New Result
			' The score is 100 when the object returned for "Bravo" converts to True, and 0
			' otherwise. For example, True or the string "True" gives 100, and False gives 0. A
			' value that cannot convert throws, and the failure is wrapped with the Test error
			' number.
			result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
				"GetVariable", _
				New Object() {"Bravo"}), Boolean), 100, 0)

			' NoCheck is read only when the score is not 100, the only case where it matters. It
			' chooses between the Html_Response_A_MES and Html_Response_B_MES texts.
			Dim flNoCheck As Boolean = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
				"GetVariable", _
				New Object() {"NoCheck"}), Boolean)

			Dim sitems As String
			' A full score lists the items that were checked. Any other score lists the items that
			' were not checked. The text for each case is taken from a different resource.
			If result.Score = 100 Then
				sitems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
					"GetVariable", _
					New Object() {"ItemsChecked"}).ToString()
				' The checked-items string goes in as it is, while both failure branches pass
				' their items through HtmlEncode first.
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sitems)
			Else
				sitems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
					"GetVariable", _
					New Object() {"ItemsNotChecked"}).ToString()
				If flNoCheck Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sitems))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sitems))
				End If
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "Test")
			Throw
		Catch oEx As Exception
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase du test de la classe : " & _
				Me.GetType().ToString(), oEx)
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_Test_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "Test")
			Throw oWrapException
		End Try
		' Success is reported as Ok directly, so the base Test is not called from this override.
		TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Méthode appelée à la fin du test de l'AU 
	''' PostTest 
	''' </summary>
	''' <returns>ReadyState</returns>
	''' <remarks>Ne pas oublier le appel à la méthode de la class mère 
	''' Return MyBase.Posttestcomplete() pour passer à l'étape suivante</remarks>
	Public Overrides Function TestComplete() As ReadyState
		' The message box content is only filled in when closing the reader window or emptying the
		' working folder fails.
		Dim oMessageBoxContent As New MessageBoxContent
		TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
		Try
			' A failure in either cleanup step is not rethrown. The method instead returns
			' ShowDialogAndWaitForManualAction with a warning box. On that path the HTML container
			' stays open and the base TestComplete is not called.
			Try
				'fermeture de la fenétre READER 
				My.Component.TestComplete.CloseExplorerWindow(Resources)
				' The folder is only emptied after the reader window has closed. If the close
				' throws, this step is skipped.
				FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
			Catch ex As Exception
				oMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
				oMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
				oMessageBoxContent.Buttons = MessageBoxButtons.OK
				oMessageBoxContent.Icon = MessageBoxIcon.Warning
				TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
			End Try
			'Fermeture du conteneur html
			My.Component.ApplicationManager.CloseHtmlContainer()
		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
			Throw
		Catch oEx As Exception
			Dim oWrapException As New WindowsApplicationException(
				"Une erreur est survenue durant la phase du testcomplete de la classe : " & _
				Me.GetType().ToString(), oEx)
			oWrapException.ErrorNumber = enuExceptionNumber.AU3x899012_TestComplete_Error
			Trace.TraceError("Error : " & oWrapException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
			Throw oWrapException
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

	''' <summary>
	''' There is one error number per lifecycle phase, running consecutively from &amp;H4711F11 for
	''' PreInit to &amp;H4711F16 for TestComplete.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x899012_PreInit_Error = &H4711F11
		AU3x899012_Init_Error = &H4711F12
		AU3x899012_InitComplete_Error = &H4711F13
		AU3x899012_PreTest_Error = &H4711F14
		AU3x899012_Test_Error = &H4711F15
		AU3x899012_TestComplete_Error = &H4711F16
	End Enum

End Class
