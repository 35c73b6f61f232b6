' An HTML-type assigned unit that runs an HTML container through a staged lifecycle. PreInit
' checks that the container page exists and initialises the container, Init points it at that same
' page, InitComplete clears a save flag, Test reads a value from the hosted content to score 100
' or 0, and TestComplete closes the container. Every stage handles errors the same way:
' WindowsApplicationException is rethrown unchanged, any other exception is wrapped with a
' stage-specific error number, and the stage's trace is closed before it returns or throws. Test
' must run before TestComplete, since TestComplete closes the container that Test reads.
Option Strict Off
Option Explicit On
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Classe au_2x688003
''' </summary>
Friend Class AU2x688003
	Inherits AssignedUnitModel


#Region "Les Enums"
	''' <summary>
	''' The numbers run on from the first member, so PreInit is 22493140, Init 22493141, and so on
	''' up to TestComplete at 22493145. Each stage's generic catch block stamps its own value on the
	''' wrapped exception.
	''' </summary>
	Private Enum enuexceptionnumber
		AU2x688003_PreInit_Error = 22493140
		AU2x688003_Init_Error
		AU2x688003_InitComplete_Error
		AU2x688003_PreTest_Error
		AU2x688003_Test_Error
		AU2x688003_TestComplete_Error
	End Enum
#End Region

#Region "Property"
	''' <summary>
	''' Get the Type of the au
	''' </summary>
	Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
		Get

			' Html matches the HTML container that PreInit, Init and TestComplete open, load and
			' close.
			Return AssignedUnitModel.enuAuType.Html

		End Get
	End Property

	''' <summary>
	''' Get the Guid of the component
	''' </summary>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Propriete des chemins d'acces
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' Reads and writes pioPaths directly. Because the property is declared Shadows, code
			' holding an AssignedUnitModel reference reaches the base member, not this one.
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property
#End Region

#Region "Pre Init"
	''' <summary>
	''' Step PRE-INITIALIZATION
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objCommon As Tools.Common = New Tools.Common
		Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try

			' Builds the page URL from BaseAnimatedAusUri plus two resource strings. Init builds
			' the same URL again at its SetContentPath call, so the two must stay in step.
			Dim strFilePath As String = objCommon.CombineUrl(DirectCast(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
			Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(strFilePath, Resources)
			' Any state other than Ok is returned to the caller as is. The trace is closed first,
			' and InitHtmlContainer and MyBase.PreInit are both skipped.
			If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return readyState
			End If

			' Only reached once the page file check has returned Ok.
			My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			' A bare Throw keeps the original exception and its stack, so errors already numbered
			' elsewhere are not wrapped twice.
			Throw

		Catch ex As Exception
			' Any other failure is wrapped so the caller always receives a
			' WindowsApplicationException that carries this stage's error number.
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_PreInit_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw wae

		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

		' The base stage runs only after this class's own work has succeeded.
		Return MyBase.PreInit()		'--> NE PAS TOUCHER !!! <--
	End Function
#End Region

#Region "Init"
	''' <summary>
	''' Step INITIALIZATION
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim objCommon As Tools.Common = New Tools.Common
		Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

		Try
			My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl( _
						DirectCast(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, _
						Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_Init_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Init")
			Throw wae

		Finally
			' Runs on every path, including both rethrows, so objCommon is released even when Init
			' fails.
			objCommon = Nothing
		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init()		'--> NE PAS TOUCHER !!! <--
	End Function
#End Region

#Region "Init Complete"
	''' <summary>
	''' Step INITIALIZATION COMPLETE
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			' Resets testSave to False each time this stage runs.
			My.Component.InitComplete.testSave = False
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_InitComplete_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw wae

		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete()		'--> NE PAS TOUCHER !!! <--
	End Function
#End Region

#Region "Pre Test"
	''' <summary>
	''' Step PRE-TEST
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_PreTest_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw wae

		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest()			'--> NE PAS TOUCHER !!! <--
	End Function
#End Region

#Region "Test"
	''' <summary>
	''' Step TEST
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

		Try

			' Because result is ByRef, the caller's variable already holds this new Result even if
			' a later line throws.
			result = New Client.Plugin.Interfaces.AssignedUnit.Result

			' Calls GetVariable("Bravo") on the element named flash and converts the reply with
			' CBool. True scores 100, while False or Nothing scores 0. A reply that cannot convert
			' raises an exception, which is wrapped with Test_Error.
			result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
			' The message follows the score: 0 gets the response text and 100 gets the well-done
			' text.
			If result.Score = 0 Then
				result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
			Else
				result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_Test_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "Test")
			Throw wae

		End Try

		' Unlike the other stages, Test passes "Ok" to the trace and builds its own Ok ReadyState
		' instead of calling the base stage.
		Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function
#End Region

#Region "Test Complete"
	''' <summary>
	''' Step TEST COMPLETE
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			' Once this has run, the container is gone, so Test can no longer read from it.
			My.Component.ApplicationManager.CloseHtmlContainer()

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception
			Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			wae.ErrorNumber = enuexceptionnumber.AU2x688003_TestComplete_Error
			Trace.TraceError("Error : " & wae.ToString)
			Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw wae

		End Try

		Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

		Return MyBase.TestComplete()	'--> NE PAS TOUCHER !!! <--
	End Function
#End Region

End Class
