' Runs one HTML-based assigned unit through the base class's phase sequence. PreInit checks the
' unit's resources and that its HTML page exists, then creates the shared HTML container. Init
' loads that page into the container, Test reads a variable from the page to score it, and
' TestComplete closes the container. The container lives in My.Component.ApplicationManager, so
' PreInit has to succeed before Init or Test use it, and TestComplete has to come after Test.
' PreInit, Init, Test and TestComplete each rethrow WindowsApplicationException unchanged and wrap
' any other exception with this class's error number for that phase.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x888005
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each error number is attached to a wrapped exception, so a logged failure shows both this
    ''' class and the phase. The six values are consecutive.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x888005_PreInit_Error = 74542084
        AU7x888005_Init_Error = 74542085
        AU7x888005_InitComplete_Error = 74542086
        AU7x888005_PreTest_Error = 74542087
        AU7x888005_Test_Error = 74542088
        AU7x888005_TestComplete_Error = 74542089
    End Enum

    Private userParameters As New Tools.UserParameters

    ''' <summary>
    ''' Marks the unit as HTML-based, which matches the HTML container it opens and scores through.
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
    ''' Exposes the base Paths as the Outlook component's Paths type so that BaseAnimatedAusUri can
    ''' be reached. DirectCast throws InvalidCastException if the base holds another Paths type. The
    ''' setter writes straight through to the base.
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
    ''' Returns the first non-Ok ReadyState from its two checks without creating the container. Only
    ''' when both checks pass does it build the container and hand off to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common
        Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Resource initialisation runs first, and a non-Ok state ends PreInit before the file
            ' check.
            rs = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.PreInit.initAU(Resources)
            If rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            ' Builds the page URL from the animated-units base URI, the referenced component
            ' folder and the container file name, all taken from resources. Init builds the same
            ' URL again, so both steps point at one page.
            rs = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.PreInit.IsHtmlFileExist(tools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                     My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                                     My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            If rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            ' Creates the shared container that Init, Test and TestComplete depend on, with a
            ' title taken from the unit's resources.
            My.Component.ApplicationManager.InitHtmlContainer(TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources.AuResources.Title)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x888005_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base phase's ReadyState becomes this method's result.
        PreInit = MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Points the container created in PreInit at the page whose existence PreInit
            ' confirmed.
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
            exception.ErrorNumber = enuExceptionNumber.AU7x888005_Init_Error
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
    ''' Does no work of its own beyond tracing before it hands off to the base phase.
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
    ''' Fills result by reading the Bravo variable from the page's "flash" element. It returns Ok
    ''' itself instead of calling the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' CBool turns the returned value into pass or fail. A value that converts to True,
            ' such as "true", gives a Score of 100. Nothing converts to False and gives 0. A value
            ' CBool cannot convert throws, and that exception is wrapped with the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Score can only be 0 or 100 here. Zero selects the response message and 100 selects
            ' the well-done message.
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
            exception.ErrorNumber = enuExceptionNumber.AU7x888005_Test_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container opened in PreInit, so this phase has to follow Test, which reads from
    ''' it.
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
            exception.ErrorNumber = enuExceptionNumber.AU7x888005_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Hands off to the base TestComplete only after the container has closed without error.
        TestComplete = MyBase.TestComplete()
    End Function
End Class
