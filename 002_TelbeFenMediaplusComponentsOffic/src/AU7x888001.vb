' Implements an HTML assigned unit whose lifecycle overrides prepare, show, score and close an
' HTML container held by My.Component.ApplicationManager. PreInit initializes resources, checks
' that the container page exists at a URL built from Paths.BaseAnimatedAusUri and two resource
' strings, and then creates the container. Init loads that same URL into it, Test reads a variable
' from the page to score the attempt, and TestComplete closes the container. Init, Test and
' TestComplete therefore depend on PreInit having finished with Ok, and the container kept by
' ApplicationManager is the state that links these calls. Exceptions that are not
' WindowsApplicationException are wrapped with a class-specific number from enuexceptionnumber.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x888001
    Inherits AssignedUnitModel

#Region "Fields"
    Private userParameters As New Tools.UserParameters
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type so that
    ''' Me.Paths.BaseAnimatedAusUri can be reached here. Both accessors go straight to MyBase.Paths,
    ''' so there is one stored value shared with the base class.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' Resource initialization comes first. A non-Ok state is returned as it is, so neither
            ' the file check nor the container creation runs.
            readyState = My.Component.PreInit.initAU(Me.Resources)

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' The URL joins the base URI, then the Var_AnimComp_Reference resource, then the
            ' HtmlContainer_FileName resource through CombineUrl. Init builds the identical URL,
            ' so a change here must be mirrored there.
            readyState = My.Component.PreInit.IsHtmlFileExist(common.CombineUrl(Me.Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' The container is created only after both checks return Ok. Init, Test and
            ' TestComplete all reach this container through ApplicationManager.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuexceptionnumber.AU7x888001_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only when every local step succeeded, and its state becomes the
        ' result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Loads the page whose existence PreInit verified into the container PreInit created,
            ' so PreInit must have completed with Ok first.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(Me.Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuexceptionnumber.AU7x888001_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw err
        Finally
            common = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' The page's flash element is asked for its Bravo variable, and CBool turns the reply
            ' into a pass flag. A reply that converts to True gives 100, and one that converts to
            ' False or is Nothing gives 0. A reply CBool cannot convert throws, and that exception
            ' is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Score can only be 0 or 100 here, so this picks the correction message for 0 and the
            ' congratulation for 100.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuexceptionnumber.AU7x888001_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Ok is returned whether the answer was right or wrong, because the outcome travels in
        ' result and not in the ready state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit. The base TestComplete runs only after this
            ' succeeds.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuexceptionnumber.AU7x888001_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Only the first value is set, so the others count up by one: PreInit is 74542059, Init is
    ''' 74542060, and so on through TestComplete at 74542064.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x888001_PreInit_Error = 74542059
        AU7x888001_Init_Error
        AU7x888001_InitComplete_Error
        AU7x888001_PreTest_Error
        AU7x888001_Test_Error
        AU7x888001_TestComplete_Error
    End Enum

#End Region
End Class
