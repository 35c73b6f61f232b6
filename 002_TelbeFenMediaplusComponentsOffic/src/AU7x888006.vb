' Runs a second HTML-based assigned unit through the same phases as its sibling, using its own
' error numbers. PreInit validates resources and checks that the page exists before it creates the
' container in ApplicationManager. Init then sets the container's content to that page. Test
' scores the page's Bravo variable as 100 or 0 and picks a message to match, and TestComplete
' closes the container. Because the container is shared state, the phases must run in order:
' PreInit before Init and Test, and TestComplete last.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x888006
    Inherits AssignedUnitModel

    ''' <summary>
    ''' These phase error numbers continue directly after AU7x888005's set, so every class and phase
    ''' pair has a distinct code.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x888006_PreInit_Error = 74542090
        AU7x888006_Init_Error = 74542091
        AU7x888006_InitComplete_Error = 74542092
        AU7x888006_PreTest_Error = 74542093
        AU7x888006_Test_Error = 74542094
        AU7x888006_TestComplete_Error = 74542095
    End Enum

    Private userParameters As New Tools.UserParameters

    ''' <summary>
    ''' Declares the unit as HTML, consistent with scoring through the HTML container.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the base Paths to the Outlook component's Paths so BaseAnimatedAusUri can be used. The
    ''' cast throws if the stored object is of another type, and assignments go straight to the base
    ''' property.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
    ''' <summary>
    ''' Stops at the first ReadyState that is not Ok and returns it. The container is created, and
    ''' the base PreInit called, only when both checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common
        Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' A non-Ok result from resource setup returns at once, before any page check.
            rs = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.PreInit.initAU(Resources)
            If rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            ' Combines the base URI, the component reference and the container file name from
            ' resources. Init rebuilds this URL, so both steps depend on the same resource values.
            rs = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.PreInit.IsHtmlFileExist(tools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                     My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                                     My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            If rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If
            ' Opens the shared container that the later phases use, titled from resources.
            My.Component.ApplicationManager.InitHtmlContainer(TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources.AuResources.Title)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x888006_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        PreInit = MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Loads into the container the same page PreInit verified.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(tools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                          My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                                          My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x888006_Init_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exception
        Finally
            tools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Init = MyBase.Init()
    End Function

    ''' <summary>
    ''' Only traces, then returns whatever the base InitComplete reports.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        InitComplete = MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        PreTest = MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Builds a new Result from the page's Bravo variable and returns Ok without calling the base
    ''' Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' For example, a page value of "true" converts to True and scores 100, and Nothing
            ' converts to False and scores 0. Text that CBool cannot convert throws, and the
            ' exception is wrapped with the Test code.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Zero means the check failed and takes the response message. The only other possible
            ' score, 100, takes the well-done message.
            If result.Score = 0 Then
                result.Message = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & _
                Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x888006_Test_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Releases the container created in PreInit, so it must run after Test has read the result.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x888006_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only once the container has closed without throwing.
        TestComplete = MyBase.TestComplete()
    End Function
End Class
