' Runs one assigned unit as an ordered series of phases, each opened and closed with a trace, with
' its result passed on to the base class when the phase succeeds. PreInit checks that the HTML
' page exists under the animated-unit base URI, in the Var_MES_Reference folder, and then
' initializes the HTML container. Init copies and extracts the animation into the working folder
' and points the container at that same page. Test reads variables from the page's "flash" element
' to set a score of 100 or 0 and a message. TestComplete closes the window, empties the working
' folder and closes the container. In every phase a WindowsApplicationException is rethrown
' unchanged, and any other exception is wrapped with that phase's number from enuExceptionNumber.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Web
Imports System.Windows.Forms
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' The enum numbers are consecutive, one per phase, so the ErrorNumber on a wrapped exception tells
''' which phase failed.
''' </summary>
Friend Class AU3x899003
	Inherits AssignedUnitModel

	''' <summary>
	''' Liste des numéros d'exceptions des méthodes de la classe
	''' </summary>
	''' <remarks></remarks>
	Private Enum enuExceptionNumber As Integer
		''' <summary>
		'''  Pré-Initialisation + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_PreInit_Error = 74522331

		''' <summary>
		''' Initialisation + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_Init_Error = 74522332

		''' <summary>
		''' InitComplete + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_InitComplete_Error = 74522333

		''' <summary>
		''' PreTest + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_PreTest_Error = 74522334

		''' <summary>
		''' Test + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_Test_Error = 74522335

		''' <summary>
		''' TestComplete + 1
		''' </summary>
		''' <remarks></remarks>
		AU3x899003_TestComplete_Error = 74522336
	End Enum


#Region " Propriétées "

	''' <summary>
	''' Retourne le type de l'unité
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
		Get
			' The unit always reports the Html type, which matches the HTML container it drives.
			Return AssignedUnitModel.enuAuType.Html
		End Get
	End Property

	''' <summary>
	'''  Retourne le Guid unique de l'unité
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Interface d'accès aux chemins
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
		Get
			' DirectCast throws InvalidCastException if pioPaths holds any type other than the
			' Word Component.Paths, so every member below that reads Paths depends on that type.
			Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
		End Get
		Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region " PreInit "

	''' <summary>
	''' PreInit
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' Vérification du fichier présence du fichier @StartPageName
	''' </remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Dim liResult As AssignedUnit.ReadyState
		Dim loCommonEo As New Tools.Common()

		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "PreInit")

		Try
			' The URL is the base animated URI followed by Var_MES_Reference and then the page
			' name; IsHtmlFileExist returns a ReadyState instead of throwing when the page is
			' missing.
			liResult = My.Component.PreInit.IsHtmlFileExist(loCommonEo.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
			' A state other than Ok goes straight back to the caller, so the HTML container is not
			' initialized and MyBase.PreInit is not called.
			If (liResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				' There is no Finally block, so the trace is closed by hand before each early
				' return or throw.
				TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")

				Return liResult
			End If

			My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")

			' A bare Throw keeps the original stack, and an exception that is already a
			' WindowsApplicationException is not wrapped a second time.
			Throw
		Catch loEx As Exception
			' Any other exception is wrapped with the PreInit number, logged with Trace.TraceError
			' and then thrown.
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_PreInit_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")

			Throw loNewEx
		End Try

		TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")

		' The base result is returned only after the page check and the container setup have both
		' succeeded.
		Return MyBase.PreInit()
	End Function

#End Region

#Region " Init "

	''' <summary>
	''' Init
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim loFoldersInfosEo As FolderInfos
		Dim loFileInfosEo As FileInfos
		Dim loCommonEo As New Tools.Common()

		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "Init")

		Try
			loFoldersInfosEo = New FolderInfos()
			' For example, if Var_MES_Reference is R1, files come from SourceFilePath\Anims and go
			' to WorkingFolder\R1.
			loFoldersInfosEo.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
			loFoldersInfosEo.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
			' There is one file pair, source name to destination name, taken from the
			' File_SourceName_1 and File_DestinationName_1 resources.
			loFileInfosEo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			loFoldersInfosEo.FileInfosList.Add(loFileInfosEo)

			' The copy must run first, because the working subfolder named after Var_MES_Reference
			' is the target of the extraction below.
			FileSystem.FileCopy(loFoldersInfosEo)

			' The extraction reads the source file in the Anims folder, not the copy, and writes
			' into the same destination folder.
			FileSystem.ExtractFile(Path.Combine(loFoldersInfosEo.SourceFolder, Resources.GetStringValue("File_SourceName_1")), loFoldersInfosEo.DestinationFolder, True)

			' Built from the same parts as the existence check in PreInit: base URI,
			' Var_MES_Reference, then the page name, so the page shown is the one checked.
			My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommonEo.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")

			Throw
		Catch loEx As Exception
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_Init_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")

			Throw loNewEx
		Finally
			' This runs on every path, including after the Catch blocks have already closed the
			' trace and thrown.
			loFoldersInfosEo = Nothing
			loFileInfosEo = Nothing
			loCommonEo = Nothing
		End Try

		TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")

		Return MyBase.Init()
	End Function

#End Region

#Region " InitComplete "

	''' <summary>
	''' InitComplete
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "InitComplete")

		Try
		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")

			Throw
		Catch loEx As Exception
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_InitComplete_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")

			Throw loNewEx
		End Try

		TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")

		' No work is done in this phase, so the base InitComplete result is returned unchanged.
		Return MyBase.InitComplete()
	End Function

#End Region

#Region " Function PreTest() As AssignedUnit.ReadyState "

	''' <summary>
	''' Programmation du pré-test
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "PreTest")

		Try
		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")

			Throw
		Catch loEx As Exception
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_PreTest_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")

			Throw loNewEx
		End Try

		TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")

		' As with InitComplete, this phase only adds tracing and returns the base PreTest result.
		Return MyBase.PreTest()
	End Function

#End Region

#Region " Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState "

	''' <summary>
	''' Code du test
	''' </summary>
	''' <param name="result"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "Test")

		Try
			' Because result is ByRef, the caller's object is replaced by a new Result before any
			' variable is read.
			result = New AssignedUnit.Result
			' CBool turns the Bravo value into a Boolean: True gives 100 and False gives 0. A
			' value that cannot convert throws InvalidCastException, which is wrapped with the
			' Test number.
			result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)
			' Read before the branch, only when the score is not 100: it is used on failure, to
			' choose between the A and B response texts.
			Dim lbIsClickMode As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
			Dim lsNoCheckVar As String
			If result.Score = 100 Then
				' On success the ItemsChecked text is passed as it is, with no encoding.
				lsNoCheckVar = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), lsNoCheckVar)

			Else
				' On failure the ItemsNotChecked text is HTML-encoded with HtmlEncode before it is
				' put into either response text.
				lsNoCheckVar = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
				' When NoCheck is true, the A response text is used; otherwise the B text is used.
				If lbIsClickMode Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(lsNoCheckVar))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(lsNoCheckVar))
				End If
			End If

		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")

			Throw
		Catch loEx As Exception
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_Test_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")

			Throw loNewEx
		End Try

		' The trace is closed with "Ok" only when the score and message have been set without an
		' exception.
		TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Ok")

		' The ready state is Ok for both scores, so pass or fail is carried only by result.Score
		' and result.Message.
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

#End Region

#Region " TestComplete "

	''' <summary>
	''' Fin du test
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		' The message box content is filled only when cleanup fails, and then goes back to the
		' caller inside the ReadyState.
		Dim loMessageBoxContentEo As New MessageBoxContent()

		TraceHelp.DebutTrace(MyBase.GetType().ToString(), "TestComplete")

		Try
			' Fermeture du container html
			Try
				' The inner Catch takes any exception from these two calls,
				' WindowsApplicationException included, so a cleanup failure never reaches the
				' outer handlers.
				My.Component.TestComplete.CloseExplorerWindow(Resources)

				FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
			Catch loEx As Exception
				' Instead of throwing, the phase asks for a warning dialog and a manual action,
				' and it returns before CloseHtmlContainer and MyBase.TestComplete run.
				loMessageBoxContentEo.Message = Resources.GetStringValue("General_Message_AP")
				loMessageBoxContentEo.Title = Resources.GetStringValue("MessageBox_Title_Warning")
				loMessageBoxContentEo.Buttons = MessageBoxButtons.OK
				loMessageBoxContentEo.Icon = MessageBoxIcon.Warning
				TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")

				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, loMessageBoxContentEo)
			End Try

			' The container is closed only after the window has closed and the working folder has
			' been emptied without error.
			My.Component.ApplicationManager.CloseHtmlContainer()
		Catch loEx As WindowsApplicationException
			TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")

			Throw
		Catch loEx As Exception
			Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType().ToString(), loEx)
			loNewEx.ErrorNumber = enuExceptionNumber.AU3x899003_TestComplete_Error
			Trace.TraceError("Error : " & loNewEx.ToString())

			TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")

			Throw loNewEx
		End Try

		TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")

		' The base TestComplete result is returned only when the whole cleanup has succeeded.
		Return MyBase.TestComplete()
	End Function

#End Region

End Class
