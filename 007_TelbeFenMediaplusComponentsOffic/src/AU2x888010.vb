''' <summary>
''' Takes one HTML-based assigned unit through the lifecycle overrides of its base
''' AssignedUnitModel. PreInit confirms that the page addressed by Paths.BaseAnimatedAusUri plus two
''' resource strings exists and then calls InitHtmlContainer. Init points the shared HtmlContainer
''' at that URL, and InitComplete resets My.Component.InitComplete.testSave. Test scores the attempt
''' from a page variable, and TestComplete closes the container. Every override brackets its work
''' with Tracehelp calls, passes a WindowsApplicationException through untouched, and turns any
''' other exception into a numbered WindowsApplicationException that is logged and thrown.
''' </summary>
Friend Class AU2x888010
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.AssignedUnitModel

    ''' <exclude />
    Private Enum enuexceptionnumber As Integer
        ''' <summary>
        ''' These are the ErrorNumber values given to wrapped exceptions, one for each lifecycle
        ''' phase. They run from 74532207 to 74532212, so the number in a log identifies both this
        ''' class and the failing phase.
        ''' </summary>
        AU2x888010_preinit_error = 74532207
        AU2x888010_init_error = 74532208
        AU2x888010_initcomplete_error = 74532209
        AU2x888010_pretest_error = 74532210
        AU2x888010_test_error = 74532211
        AU2x888010_testcomplete_error = 74532212
    End Enum

    ''' <summary>Propriété d'accès à la classe Paths du module. Le stockage en interne est effectué dans la variable pioPaths de la classe de base AssignedUnitModel.</summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            ' Paths has no storage of its own and goes straight to the base field pioPaths.
            ' Whatever is assigned here is what PreInit and Init read through
            ' Paths.BaseAnimatedAusUri.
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
    ''' Two steps in order: check that the page exists, then initialise the container titled with
    ''' Resources.Title. The base PreInit runs only if neither step failed or threw.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The URL is CombineUrl of the base URI, the Var_AnimComp_Reference resource string
            ' and the HtmlContainer_FileName resource string. Init must build exactly the same
            ' URL; if the two diverge, the page that is checked and the page that is loaded
            ' differ.
            Dim oFileExist As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl( _
                                                                        Paths.BaseAnimatedAusUri, _
                                                                        Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                        Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' A non-Ok check result is handed back to the caller unchanged, leaving the container
            ' uninitialised and the base PreInit uncalled. FinTrace still runs so tracing stays
            ' balanced.
            If oFileExist.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oFileExist
            End If

            ' The container is initialised only after the file check has returned Ok.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own number and
            ' stack trace. The bare Throw rethrows it without wrapping or logging it again.
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is nested as the inner exception of a new
            ' WindowsApplicationException. The new exception is tagged with this phase's number,
            ' logged through Trace.TraceError, and thrown once FinTrace has run.
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_preinit_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Success path: once the check and container initialisation complete, the base PreInit
        ' produces the returned state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Sets the HtmlContainer content to the URL that PreInit checked, rebuilding it from the same
    ''' three parts rather than storing it between calls.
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
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_init_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsException
        Finally
            ' The Finally block clears the helper reference on every exit, whether SetContentPath
            ' succeeded or one of the catch blocks rethrew.
            oCommon = Nothing
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init decides the result, and is reached only when loading the content path
        ' raised no exception.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Clears the testSave flag on My.Component.InitComplete; nothing else is done before
            ' the base InitComplete is called.
            My.Component.InitComplete.testSave = False
        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_initcomplete_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Apart from tracing, the returned state is exactly what the base PreTest gives.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch exWindows As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_pretest_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Builds a fresh Result for the caller through the ByRef parameter and fills in its score and
    ''' message. The method returns Ok whenever nothing throws, even when Score is 0, and does not
    ''' call MyBase.Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' GetVariable is invoked on the flash element with the argument Bravo, and the reply
            ' goes through CBool. "true" yields Score 100; "false" or Nothing yields 0. An
            ' unconvertible reply throws, and the catch below wraps it with the test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' Because Score is always 0 or 100 at this point, this test selects the message:
            ' Html_Response_A_AnimComp when the check failed, Html_WellDone_AnimComp when it
            ' passed. Both come from GetBaseStringValue.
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
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_test_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsException
        End Try
        ' The trailing "Ok" argument is given to FinTrace only on this success exit, not on the
        ' catch paths.
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Ends the unit by calling CloseHtmlContainer, the counterpart of PreInit's InitHtmlContainer
    ''' call. The base TestComplete is skipped if closing throws.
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
            oWindowsException.ErrorNumber = enuexceptionnumber.AU2x888010_testcomplete_error
            Trace.TraceError("Error : " & oWindowsException.ToString())
            TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

End Class
