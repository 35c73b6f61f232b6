''' <summary>
''' Runs one HTML-based assigned unit through the lifecycle overrides of its base AssignedUnitModel.
''' PreInit checks that a page URL built from Paths.BaseAnimatedAusUri and two resource strings
''' exists, then calls InitHtmlContainer. Init loads that same URL into the shared HtmlContainer,
''' and InitComplete clears My.Component.InitComplete.testSave. Test reads a variable from the
''' loaded page to score the attempt, and TestComplete closes the container. Each override traces
''' entry and exit through Tracehelp, rethrows WindowsApplicationException unchanged, and wraps any
''' other exception in a numbered WindowsApplicationException before logging and throwing it.
''' </summary>
Friend Class AU2x888009
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.AssignedUnitModel

    ''' <exclude />
    Private Enum enuexceptionnumber As Integer
        ''' <summary>
        ''' These numbers are stamped on the WindowsApplicationException built when an unexpected
        ''' exception escapes a phase. There is one value per lifecycle override, running from
        ''' 74532201 to 74532206, so a logged ErrorNumber tells which phase of this class failed.
        ''' </summary>
        AU2x888009_preinit_error = 74532201
        AU2x888009_init_error = 74532202
        AU2x888009_initcomplete_error = 74532203
        AU2x888009_pretest_error = 74532204
        AU2x888009_test_error = 74532205
        AU2x888009_testcomplete_error = 74532206
    End Enum

    ''' <summary>Propriété d'accès à la classe Paths du module. Le stockage en interne est effectué dans la variable pioPaths de la classe de base AssignedUnitModel.</summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            ' This property reads and writes the base class field pioPaths directly, so a value
            ' set here is the one every Paths.BaseAnimatedAusUri lookup in PreInit and Init sees.
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>Retourne le type de contenu géré par l'unité</summary>
    ''' <remarks>Retourne la valeur enuAuType.Html</remarks>
    Public Overrides ReadOnly Property Type() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Validates the page before anything is shown, then prepares the HTML container. A non-Ok file
    ''' check is returned as-is so the caller sees why the unit cannot start, and MyBase.PreInit is
    ''' reached only when both steps succeed.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' CombineUrl assembles the URL from the base animated-units URI, the
            ' Var_AnimComp_Reference resource string and the HtmlContainer_FileName resource
            ' string. Init builds the identical URL, so a change to any of these arguments must be
            ' made in both places, or Init would load a page PreInit never checked.
            Dim oFileExist As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl( _
                                                                        Paths.BaseAnimatedAusUri, _
                                                                        Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                        Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' Early exit: any state other than Ok skips InitHtmlContainer and the base PreInit.
            ' FinTrace is called first so the DebutTrace above stays paired.
            If oFileExist.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oFileExist
            End If

            ' This is reached only after the file check returned Ok, and the container is titled
            ' with Resources.Title.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its number, so it is only traced and
            ' rethrown with a bare Throw. This keeps its stack trace and avoids a second wrapping
            ' layer or a duplicate TraceError entry.
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. That exception gets this phase's number, is written to
            ' Trace.TraceError, and is thrown after FinTrace closes the trace.
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_preinit_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On the normal path, the base class decides the final ReadyState once the file check has
        ' passed and InitHtmlContainer has returned.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Loads the page into the shared HtmlContainer using the same three-part URL that PreInit
    ''' verified; no second existence check is made here.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl( _
                                                                            Paths.BaseAnimatedAusUri, _
                                                                            Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                            Resources.GetStringValue("HtmlContainer_FileName")))

        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_init_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsException
        Finally
            ' The Finally block runs on success and on both catch paths, dropping the helper
            ' reference before the method leaves.
            oCommon = Nothing
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' This is reached only when SetContentPath did not throw, and the base Init supplies the
        ' returned state.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The only work in this phase is resetting the testSave flag on
            ' My.Component.InitComplete before delegating to the base InitComplete.
            My.Component.InitComplete.testSave = False
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_initcomplete_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Adds entry and exit tracing around the base PreTest, whose ReadyState is returned unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_pretest_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the attempt from the loaded page and reports the outcome through the ByRef result,
    ''' which is replaced by a new Result object. The returned ReadyState is Ok whenever no
    ''' exception occurs, whatever the score, and MyBase.Test is never called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' InvokeMember asks the container's flash element for GetVariable with the argument
            ' Bravo, and CBool turns the reply into a Boolean. A reply of "true" gives Score 100,
            ' while "false" or Nothing gives 0. A reply CBool cannot convert throws, and the catch
            ' below wraps it with the test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' Score can only be 0 or 100 here, so this branch picks the message:
            ' Html_Response_A_AnimComp for 0 and Html_WellDone_AnimComp for 100. Both are read
            ' with GetBaseStringValue rather than GetStringValue.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_test_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsException
        End Try
        ' Only the success path passes the extra "Ok" argument to FinTrace; the catch paths trace
        ' without it.
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container that PreInit set up through InitHtmlContainer, then defers to the base
    ''' TestComplete for the returned state. If closing fails, the base method is not called.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888009_testcomplete_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

End Class
