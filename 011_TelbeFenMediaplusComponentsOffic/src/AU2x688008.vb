' Runs one assigned unit that shows an HTML page inside a shared HTML container and scores the
' user from a variable read back out of that page. PreInit checks that the page file exists and
' then sets up the container through ApplicationManager. Init loads the same page into it, Test
' reads the "Bravo" variable to set the result, and TestComplete closes the container, so the
' phases rely on running in that order. Every phase uses the same error handling: a
' WindowsApplicationException passes through unchanged, and any other exception is wrapped with
' that phase's own error number and logged.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces


Friend Class AU2x688008 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Reporting Html makes the base model treat this unit as an HTML-based unit.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

	Public Overrides ReadOnly Property Guid() As Guid
		Get
            Return Nothing
        End Get
	End Property
    ''' <summary>
    ''' Shadows the base Paths and exposes the inherited pioPaths field as Paths. DirectCast throws
    ''' if another type is stored there, and the phase catch blocks then wrap that error.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

	''' <summary>
	''' There is one consecutive number per lifecycle phase, so a logged ErrorNumber shows which
	''' phase failed.
	''' </summary>
	Private Enum enuexceptionnumber
        AU2x688008_PreInit_Error = 22493170
        AU2x688008_Init_Error = 22493171
        AU2x688008_InitComplete_Error = 22493172
        AU2x688008_PreTest_Error = 22493173
        AU2x688008_Test_Error = 22493174
        AU2x688008_TestComplete_Error = 22493175
	End Enum

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
       
        Dim ptcTool As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL is the animated-units base URI joined with the reference folder and the HTML
            ' file name taken from resources. Init builds the same URL, so the file checked here
            ' is the file that gets loaded. If the check is not Ok, its state is returned as is,
            ' and neither the container setup nor the base PreInit runs.
            Dim preInitState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(ptcTool.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")}), Resources)
            If (preInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            ' The container is set up with the resource title only after the file check passes.
            ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch exw As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688008_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when no exception occurred.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim ptcTool As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try handles the errors, and the outer Try exists only so that its Finally
            ' runs on every path.
            Try
                'Chargement de la page html dans la fenêtre sous jacente
                'HtmlContainer est un object utilisé par le pere, le Pere utilise aussi cet objet.
                ApplicationManager.HtmlContainer.SetContentPath(ptcTool.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch exw As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                newEx.ErrorNumber = enuexceptionnumber.AU2x688008_Init_Error
                Trace.TraceError("Error : " & newEx.ToString())
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw newEx
            End Try
        Finally
            ' This runs on success and on both throw paths, releasing the local helper in every
            ' case.
            ptcTool = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'NE PAS SUPPRIMER CETTE LIGNE
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' This resets the shared testSave flag at the end of each initialisation.
            My.Component.InitComplete.testSave = False
        Catch exw As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688008_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch exw As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688008_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' PreTest adds only tracing, so its outcome is whatever the base PreTest returns.
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'cette procedure doit renseigner le resultat du test
            result = New AssignedUnit.Result()
            ' This calls GetVariable("Bravo") on the page's "flash" member and converts the reply
            ' with CBool. A reply of True gives 100, and False or Nothing gives 0. A reply that
            ' CBool cannot convert becomes a Test error through the generic catch.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The message depends only on the score: 0 gets the answer text and 100 gets the
            ' well-done text.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch exw As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688008_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The state is Ok whenever no exception occurred, so pass or fail is carried by
        ' result.Score and not by the ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' This closes the container that PreInit set up. A failure here is wrapped with the
            ' TestComplete number.
            ApplicationManager.CloseHtmlContainer()
        Catch exw As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688008_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
