' Drives one assigned unit whose exercise is a Flash animation shown in an HTML container, through
' the base model's phase methods. PreInit checks that the page exists at the unit's URL and opens
' the container. Init copies and extracts the animation files into a local folder and points the
' container at that same URL. Test reads Flash variables to score the attempt and build a message,
' and TestComplete closes an explorer window, clears the local folder and closes the container.
' Each phase traces its entry and exit and turns unexpected exceptions into a
' WindowsApplicationException carrying that phase's own error number.
#Region " Imports statements "
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
#End Region

''' -----------------------------------------------------------------------------
''' <summary>
''' Gestion pour a UA : 899007 de la composante
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class AU4x899007
	Inherits AssignedUnitModel

#Region " Private constants "

	''' <summary>
	''' There is one number per phase, so the ErrorNumber on a wrapped exception tells which phase
	''' failed; a WindowsApplicationException raised by a callee keeps its own number because it is
	''' rethrown unwrapped.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x899007_PreInit_Error = 64510858
		AU4x899007_Init_Error = 64510859
		AU4x899007_InitComplete_Error = 64510860
		AU4x899007_PreTest_Error = 64510861
		AU4x899007_Test_Error = 64510862
		AU4x899007_TestComplete_Error = 64510863
	End Enum

#End Region

#Region "Shared constants"

#End Region

#Region " Properties "

	Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
		Get
			' Html marks the unit as one that runs in the HTML container that PreInit opens and
			' TestComplete closes.
			Return enuAuType.Html
		End Get
	End Property

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths so code here gets the component-specific type; the getter casts the
	''' shared base field pioPaths, so DirectCast throws InvalidCastException if that field holds
	''' another type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return DirectCast(pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region " Public methods "


#Region " Phases "
	Public Overrides Function PreInit() As ReadyState

		' Variables
		Dim ioComm As New Tools.Common
		Dim enuResult As ReadyState

		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try

               ' The URL is BaseAnimatedAusUri, then the unit's MES reference, then the container
               ' file name; Init sets the same three parts as the container content path, so both
               ' calls must change together.
               enuResult = My.Component.PreInit.IsHtmlFileExist(ioComm.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

               ' Any state other than Ok is handed back unchanged, so the container is not opened
               ' and the base PreInit is not called; the Finally block still runs.
               If enuResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return enuResult
               End If
               ' Initialisation du container Html
               My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

           Catch ex As Common.Exceptions.WindowsApplicationException
               ' Exceptions already of the application type pass through unwrapped; the end trace
               ' is written here because the normal one at the end of the method is skipped on a
               ' throw.
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw
           Catch exp As Exception
               Dim newEx As BaseException

               ' Any other exception is wrapped with the class name and the PreInit number, logged
               ' through Trace, and thrown in its place with the original kept as the inner
               ' exception.
               newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_PreInit_Error
               Trace.TraceError("Error : " & newEx.ToString)

               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw newEx
           Finally
               ioComm = Nothing
           End Try

           ' Fin de trace
           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		' Retour de la méthode de base
		Return MyBase.PreInit

	End Function

	Public Overrides Function Init() As ReadyState

		' Variables
		Dim ioInit As Client.Plugin.Base.Component.FolderInfos
		Dim ioFileInfo As Client.Plugin.Base.Component.FileInfos
		Dim ioComm As New Tools.Common


		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try

			ioInit = New Client.Plugin.Base.Component.FolderInfos
			' The source is the Anims subfolder of the component sources, and the destination is a
			' subfolder named after the MES reference under Paths(Resources), the folder that
			' TestComplete later empties.
			ioInit.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
               ioInit.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

               ' Only one file is listed: File_SourceName_1 is copied under the name
               ' File_DestinationName_1.
               ioFileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               ioInit.FileInfosList.Add(ioFileInfo)

               Client.Plugin.Base.Component.FileSystem.FileCopy(ioInit)
               ' Extraction reads the original file in the source folder, not the renamed copy,
               ' and writes into the same destination folder that the copy used.
               Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(ioInit.SourceFolder, Resources.GetStringValue("File_SourceName_1")), ioInit.DestinationFolder, True)

               ' Chemin du container Html 
               My.Component.ApplicationManager.HtmlContainer.SetContentPath(ioComm.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

		Catch ex As Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch exp As Exception
			Dim newEx As BaseException

			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_Init_Error
			Trace.TraceError("Error : " & newEx.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw newEx
		Finally
			ioInit = Nothing
               ioFileInfo = Nothing
			ioComm = Nothing
		End Try

		' Fin de trace
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		' Retour de la méthode de base
		Return MyBase.Init

	End Function


	Public Overrides Function InitComplete() As ReadyState

		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		' This phase does no work of its own; the block keeps the shared trace-and-wrap pattern
		' before the base InitComplete runs.
		Try


		Catch ex As Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch exp As Exception
			Dim newEx As BaseException

			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_InitComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw newEx
		End Try

		' Fin de trace
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

		' Retour de la méthode de base
		Return MyBase.InitComplete

	End Function

	Public Overrides Function PreTest() As ReadyState

		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		' This phase is also empty apart from tracing, so its result is whatever the base PreTest
		' returns.
		Try

		Catch ex As Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch exp As Exception
			Dim newEx As BaseException

			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_PreTest_Error
			Trace.TraceError("Error : " & newEx.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw newEx
		End Try

		' Fin de trace
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

		' Retour de la méthode de base
		Return MyBase.PreTest

	End Function

	''' <summary>
	''' Because result is ByRef, the caller's variable is replaced as soon as the new Result is
	''' created, so a failure later in the method leaves the caller holding a partly filled Result.
	''' On success the method returns Ok directly instead of calling the base Test.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		Try
			' Résultat de la classe
			result = New Client.Plugin.Interfaces.AssignedUnit.Result
               ' Bravo is read from the Flash object and passed through CBool, so it must come
               ' back as something VB can turn into a Boolean; true gives 100 and false gives 0,
               ' with no partial score.
               result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

               Dim bNoCheck As Boolean
               ' Read and used only when the score is not 100, to choose between message A
               ' and message B.
               bNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

               Dim sItemsChecked As String

               ' A pass lists ItemsChecked under the well-done text, while a fail lists
               ' ItemsNotChecked, HTML-encoded, under response A when NoCheck is set and under
               ' response B otherwise. For example, Bravo false and NoCheck true gives a score of
               ' 0 with message A.
               If result.Score = 100 Then
                   ' If the Flash variable comes back as Nothing, ToString throws
                   ' NullReferenceException, which the generic catch wraps as the Test error.
                   sItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                   result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sItemsChecked)
               Else
                   sItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                   If bNoCheck Then
                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sItemsChecked))
                   Else
                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sItemsChecked))
                   End If
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch exp As Exception
               Dim newEx As BaseException

               newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_Test_Error
               Trace.TraceError("Error : " & newEx.ToString)

               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw newEx
		End Try

		' Fin de trace
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

		' Retour de la méthode pour lui faire prendre en compte le délai running
		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	Public Overrides Function TestComplete() As ReadyState
           ' This content is filled only when cleanup fails, and it describes the warning dialog
           ' handed back to the caller.
           Dim ioMbc As New Client.Plugin.Base.V1.Forms.MessageBoxContent

		' Début de trace
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
               ' Ferme la fenêtre explorer ouverte par le QCM Flash
               Try
                   ' The inner catch takes every exception from these two steps, including the
                   ' application type, so a cleanup failure never reaches the outer handlers.
                   My.Component.TestComplete.CloseExplorerWindow(Resources)

                   'Supprime le répertoire utilisé par la page html.
                   Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

               Catch exfs As Exception
                   ' On cleanup failure the method returns early with a warning dialog and a
                   ' manual-action state; the container stays open and the base TestComplete is
                   ' not called.
                   ioMbc.Message = Resources.GetStringValue("General_Message_AP")
                   ioMbc.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                   ioMbc.Buttons = Windows.Forms.MessageBoxButtons.OK
                   ioMbc.Icon = Windows.Forms.MessageBoxIcon.Warning
                   'Fin de trace
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                   Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, ioMbc)
               End Try

               ' Fermeture du container
               My.Component.ApplicationManager.CloseHtmlContainer()
           Catch ex As Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch exp As Exception
			Dim newEx As BaseException

			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
               ' Only errors from closing the container reach this point, since cleanup errors
               ' were already turned into the manual-action state.
               newEx.ErrorNumber = enuExceptionNumber.AU4x899007_TestComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)

			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw newEx
		End Try

		' Fin de trace
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

		' Retour de la méthode de base
		Return MyBase.TestComplete

	End Function
#End Region

#End Region

End Class
