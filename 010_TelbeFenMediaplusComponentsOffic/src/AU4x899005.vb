' Runs the lifecycle phases of an assigned unit whose exercise is shown in an HTML container.
' PreInit checks that the exercise page can be reached and opens the container. Init copies and
' extracts the exercise files, then points the container at that same page URL. Test reads
' variables from the container's "flash" element to build a score and message. TestComplete closes
' any explorer window, empties the working folder and closes the container. Each phase brackets
' its work with DebutTrace/FinTrace and wraps unexpected exceptions in a
' WindowsApplicationException carrying a phase-specific number.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU4x899005
	Inherits AssignedUnitModel

	''' <summary>
	''' Each lifecycle method sets its own member as ErrorNumber when it wraps an unexpected
	''' exception, so a logged number identifies the failing phase. Exceptions that are already
	''' WindowsApplicationException keep their own number.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x899005_PreInit_Error = 64510846
		AU4x899005_Init_Error = 64510847
		AU4x899005_InitComplete_Error = 64510848
		AU4x899005_PreTest_Error = 64510849
		AU4x899005_Test_Error = 64510850
		AU4x899005_TestComplete_Error = 64510851
	End Enum

	''' <summary>
	''' Renvoie le type d'objet assigné à l'interface MEDIAplus
	''' </summary>
	Public Overrides ReadOnly Property Type() As enuAuType
		Get
			Return enuAuType.Html
		End Get
	End Property

	''' <summary>
	''' Renvoie le Guid de la classe
	''' </summary>
	Public Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths and reads and writes the pioPaths field directly. PreInit and Init
	''' use its BaseAnimatedAusUri and SourceFilePath, while Init and TestComplete index it with
	''' Resources to get the working folder.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal p_Value As Component.Paths)
			pioPaths = p_Value
		End Set
	End Property

	''' <summary>
	''' Phase de pré-initialisation. 
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Dim l_oCommon As New Tools.Common
		Dim l_epsReturnValue As AssignedUnit.ReadyState
		' Every exit path below calls FinTrace exactly once, so each DebutTrace is paired whether
		' the method returns early, returns normally or throws.
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			' Vérifier la présence du fichier .html
			l_epsReturnValue = My.Component.PreInit.IsHtmlFileExist(l_oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
			' Any state other than Ok is passed back unchanged, and the HTML container is not
			' initialised.
			If l_epsReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return l_epsReturnValue
			End If

			' Initialisation du container HTML
			My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
		Catch l_Ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_PreInit_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw l_VbeEx
		Finally
			l_oCommon = Nothing
		End Try

		' Once the file check passes, the value returned comes from the base PreInit, not from the
		' check.
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Phase d'initialisation
	''' Effectue les copies et extraction nécessaires
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim l_oFolders As Client.Plugin.Base.Component.FolderInfos
		Dim l_oFiles As Client.Plugin.Base.Component.FileInfos
		Dim l_oCommon As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try
			' Copies / Extraction de fichiers
			l_oFolders = New Client.Plugin.Base.Component.FolderInfos
			l_oFolders.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
			' The destination is the working folder from Paths(Resources) plus a subfolder named
			' after the exercise reference. TestComplete later empties Paths(Resources), which
			' contains this subfolder.
			l_oFolders.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

			l_oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			l_oFolders.FileInfosList.Add(l_oFiles)
			' The folder pair holds a single file entry, so only File_SourceName_1 is copied,
			' under the name File_DestinationName_1. The extraction that follows reads the
			' original file in the Anims source folder, not the copy.
			Client.Plugin.Base.Component.FileSystem.FileCopy(l_oFolders)

			' EXTRACTION
			Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(l_oFolders.SourceFolder, Resources.GetStringValue("File_SourceName_1")), l_oFolders.DestinationFolder, True)

			' Définir l'url vers l'animation dans le container à l'aide du composant common
			My.Component.ApplicationManager.HtmlContainer.SetContentPath(l_oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
		Catch l_Ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_Init_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw l_VbeEx
		Finally
			l_oFolders = Nothing
			l_oFiles = Nothing
			l_oCommon = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init
	End Function

	''' <summary>
	''' Phase de fin d'initialisation. 
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		' The Try holds no work, so InitComplete only traces and returns the base result; its
		' handlers keep the same wrapping pattern as the other phases.
		Try

		Catch l_Ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_InitComplete_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw l_VbeEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Pré-initialisation du test
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		' As in InitComplete, nothing runs inside the Try; the method traces and defers to the
		' base PreTest.
		Try
		Catch l_Ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_PreTest_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw l_VbeEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Récupération de la note et UCC
	''' </summary>
	Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try

			' Because result is ByRef, the caller receives this new instance, which the lines
			' below fill with a score and a message.
			result = New Interfaces.AssignedUnit.Result
			' Le score est récupéré de la variable Bravo
			result.Score = (If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0))

			' CBool throws on a container value it cannot convert, and that exception ends up
			' wrapped as Test_Error below. Example: Bravo "True" gives Score 100 and the
			' ItemsChecked list. Bravo "False" with NoCheck "True" gives Score 0 and response A.
			' Bravo "False" with NoCheck "False" gives response B.
			Dim l_blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

			Dim l_strUcc As String

			'récupération du message et de l'UCC
			If result.Score = 100 Then
				' On success, Html_WellDone_MES is paired with the checked-items string exactly as
				' the container returns it. The failure branches HtmlEncode the unchecked list
				' before passing it to CreateMESItems.
				l_strUcc = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), l_strUcc)
			Else
				l_strUcc = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
				' NoCheck is read only on failure, the only case where it matters: True selects
				' response A, False selects response B.
				If l_blnNoCheck Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(l_strUcc))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(l_strUcc))
				End If
			End If

		Catch l_Ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_Test_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw l_VbeEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		' Returns Ok directly without calling the base Test; the score and message reach the
		' caller only through result.
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' action suite à un click sur le bouton test
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Dim l_Result As AssignedUnit.ReadyState
		Dim l_MbContent As New MessageBoxContent
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try

			' This inner Catch takes every exception from closing the explorer window or emptying
			' the folder, WindowsApplicationException included. It turns the failure into a
			' warning-dialog state rather than an error.
			Try
				' Fermeture de l'explorer automatique si existante
				My.Component.TestComplete.CloseExplorerWindow(Resources)

				' Suppression des fichiers
				Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
			Catch l_Ex As Exception
				l_MbContent.Message = Resources.GetStringValue("General_Message_AP")
				l_MbContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
				l_MbContent.Buttons = MessageBoxButtons.OK
				l_MbContent.Icon = MessageBoxIcon.Warning
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
				' On this early return, CloseHtmlContainer and the base TestComplete are both
				' skipped, so the container stays open while the user acts on the dialog.
				l_Result = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, l_MbContent)
				Return l_Result
			End Try

			' Fermeture du container HTML
			My.Component.ApplicationManager.CloseHtmlContainer()

		Catch l_Ex As WindowsApplicationException
			' The outer handlers only see failures from CloseHtmlContainer, because the inner
			' block absorbs everything else.
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch l_Ex As Exception
			Dim l_VbeEx As WindowsApplicationException
			l_VbeEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, l_Ex)
			l_VbeEx.ErrorNumber = enuExceptionNumber.AU4x899005_TestComplete_Error
			Trace.TraceError("Error : " & l_VbeEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw l_VbeEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' The base TestComplete runs only after the working folder has been emptied and the
		' container closed.
		Return MyBase.TestComplete()
	End Function

End Class
