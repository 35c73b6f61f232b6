' Drives an HTML-based assigned unit through the base class's lifecycle: check that a page exists,
' open and load it in the HTML container, score the learner from a page variable, then close the
' container. Each phase traces its start and end, rethrows existing WindowsApplicationException
' instances as they are, and wraps other exceptions with a phase-specific error number. Phase
' order matters because Init and Test use the container that PreInit opens, and TestComplete
' closes it.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Friend Class AU2x888008

    Inherits AssignedUnitModel

#Region "Constants declarations"

    ''' <summary>
    ''' Error numbers 74532195 to 74532200, one per lifecycle phase in order, so a failure's
    ''' ErrorNumber names the class and phase without reading the message.
    ''' </summary>
    Private Enum enuexceptionnumber

        AU2x888008_preinit_error = 74532195
        AU2x888008_init_error = 74532196
        AU2x888008_initcomplete_error = 74532197

        AU2x888008_pretest_error = 74532198
        AU2x888008_test_error = 74532199
        AU2x888008_testcomplete_error = 74532200
    End Enum

#End Region

#Region "Shared variables "

#End Region

#Region "Class variables "

#End Region

#Region "Properties"

    ''' <summary>
    ''' Marks this unit as an Html unit, so it is presented through the HTML container.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get

    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class field pioPaths to Component.Paths on every read; a field holding
    ''' another type makes the getter throw.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' A not-Ok state from the existence check is handed straight back to the caller, skipping
    ''' container creation and MyBase.PreInit; only an Ok check reaches the base call.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim localReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim localcommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Builds the page URL from BaseAnimatedAusUri plus the Var_AnimComp_Reference and
            ' HtmlContainer_FileName resource strings, which Init must reproduce exactly to load
            ' the file checked here.
            localReadyState = My.Component.PreInit.IsHtmlFileExist(localcommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}), Resources)


            If (localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Ends the trace before returning early, keeping start and end trace entries
                ' paired.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return localReadyState
            End If

            ' Creates the container, titled from Resources.Title, only once the page is known to
            ' exist.
            ApplicationManager.InitHtmlContainer(Resources.Title)


        Catch excep As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and stack through the bare Throw.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch excep As Exception
            ' Other failures become a WindowsApplicationException carrying the preinit number,
            ' with the cause kept as inner exception and written to the trace log before throwing.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_preinit_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim localcommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Loads the page into the container created in PreInit; if PreInit returned early,
            ' this phase has no container to use.
            ApplicationManager.HtmlContainer.SetContentPath(localcommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch excep As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_init_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex

        Finally
            localcommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Resets the module-level testSave flag in My.Component.InitComplete; the flag is
            ' shared state, not a field of this unit.
            My.Component.InitComplete.testSave = False

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch excep As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_initcomplete_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Contributes nothing beyond tracing and the base PreTest state.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch excep As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_pretest_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Overwrites the ByRef result with a fresh Result, so caller-supplied contents are lost.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' Asks the "flash" element for its "Bravo" variable and scores the CBool of the reply.
            ' For example, "True" gives 100, and "False" or Nothing gives 0. A reply that cannot
            ' be converted raises an exception that is wrapped with the test error number.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' A score of 0 selects the answer message and 100 selects the well-done message, both
            ' from the base string table.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch excep As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_test_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Reports Ok whatever the score, without consulting MyBase.Test; pass or fail is carried
        ' only by result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened during PreInit once testing ends.
            ApplicationManager.CloseHtmlContainer()
        Catch excep As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch excep As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excep)
            ex.ErrorNumber = enuexceptionnumber.AU2x888008_testcomplete_error
            Trace.TraceError("Error : " & ex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
