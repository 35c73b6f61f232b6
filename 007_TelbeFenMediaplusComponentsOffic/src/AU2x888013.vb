' Runs one HTML-based assigned unit through the host's lifecycle phases. PreInit checks that a
' page exists at a URL built from BaseAnimatedAusUri and two resource strings, then asks
' ApplicationManager to set up the HTML container. Init loads that same URL into the container,
' InitComplete clears a shared flag, Test scores the learner from a variable read out of the page,
' and TestComplete closes the container. No state is kept in fields: the phases share the
' container held by My.Component.ApplicationManager. Every phase lets WindowsApplicationException
' pass through unchanged and wraps any other exception with this class's own error number.
Imports TelbeFen.Common.Exceptions
Imports Mp = TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x888013
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per lifecycle phase, so a logged error
    ''' identifies both this class and the phase that failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x888013_preinit_error = &H4714581
        AU2x888013_init_error = &H4714582
        AU2x888013_initcomplete_error = &H4714583
        AU2x888013_pretest_error = &H4714584
        AU2x888013_test_error = &H4714585
        AU2x888013_testcomplete_error = &H4714586
    End Enum

#Region "Class"

#Region "Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code holding an AssignedUnitModel
    ''' reference reaches the base Paths and not this accessor over pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Lifecycle methods"

    ''' <summary>
    ''' Returns the non-Ok readiness state as soon as the page check fails; in that case no
    ''' container is set up and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New AssignedUnits.Tools.Common
        Dim enuReady As Mp.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The same three parts are combined in Init, so the page checked here is the page
            ' loaded there; change both together.
            enuReady = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                                    Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            If enuReady.ReadyState <> Mp.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReady
            End If

            ' Runs only after the page check returned Ok, and passes the unit's resource title to
            ' the container.
            My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries an error number, so a bare Throw
            ' re-raises it with its original stack and number.
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the preinit error number and logged before
            ' rethrowing; FinTrace is called on every exit path so each DebutTrace has a matching
            ' end entry.
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_preinit_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Points the HTML container at the unit's page and then defers to the base Init.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New AssignedUnits.Tools.Common

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), _
                Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_init_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newExcept
        Finally
            ' Only drops the local reference to the helper; the URL has already been passed on by
            ' this point.
            oCommon = Nothing
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Clears the flag on the shared component object before the base InitComplete runs.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_initcomplete_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Only traces and defers to the base PreTest; the error handling around the Try matches the
    ''' other phases.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_pretest_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Replaces the caller's result through ByRef. If an exception is raised after the first line
    ''' of the Try, the caller may already hold a new Result with no score set.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mp.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' CBool maps a True value to 100 and False or Nothing to 0; a value CBool cannot
            ' convert throws InvalidCastException, which is wrapped below with the test error
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The message follows the score: a score of 0 gets the response text, a score of 100
            ' gets the congratulation text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_test_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok regardless of the score and does not call the base Test, so the outcome lies
        ' only in result.Score and result.Message.
        Return New Mp.Base.AssignedUnit.ReadyState(Mp.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Closes the container that ApplicationManager set up during PreInit.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888013_testcomplete_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
