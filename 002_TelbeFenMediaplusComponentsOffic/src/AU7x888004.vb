' Handles a second HTML unit through the same staged lifecycle, with its own range of error
' numbers. PreInit gates on resource setup and on the page existing, then opens the HTML container
' held by ApplicationManager. Init then loads the page into that container, and Test turns the
' embedded "flash" element's "Bravo" variable into a score of 100 or 0. TestComplete closes the
' container. The shared container must be opened before Init and Test, and closed once testing
' ends.
#Region " Options "
Option Strict On
Option Explicit On
Option Infer Off
#End Region

#Region " Imports "
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Extensions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook
#End Region
Friend Class AU7x888004 : Inherits AssignedUnitModel

#Region " Declarations "

#Region " Public "

    ''' <summary>
    ''' Numbering starts at 74542078, one past AU7x888003's last value, so Init is 74542079,
    ''' InitComplete 74542080 and PreTest 74542081. Test is set explicitly to 74542082, the value it
    ''' would get anyway, and TestComplete becomes 74542083.
    ''' </summary>
    Private enum enuExceptionNumber
        AU7x888004_PreInit_Error = 74542078
        AU7x888004_Init_Error
        AU7x888004_InitComplete_Error
        AU7x888004_PreTest_Error
        AU7x888004_Test_Error = 74542082
        AU7x888004_TestComplete_Error
    End enum
    Public Overrides ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid
        End Get
    End Property

#End Region

#Region " Private "

    Private userParameters As New UserParameters

#End Region

#Region " Protected "

    ''' <summary>
    ''' Exposes the base Paths as Component.Paths so that BaseAnimatedAusUri is available. The cast
    ''' throws InvalidCastException if any other Paths type was stored, and the setter writes
    ''' straight back to the base.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#End Region

#Region " Interfaces - Implémentation "

#Region " AssignedUnit.Interface "

#Region " PreInit "
    ''' <summary>
    ''' Any gate whose state is not Ok ends PreInit and returns that state unchanged. The container
    ''' is then never opened and the base PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loc_Cmn As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim loc_readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If loc_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return loc_readyState
            End If

            ' The page URL here must match the one Init builds from the same three parts, or the
            ' existence check would test a different page from the one loaded.
            loc_readyState = My.Component.PreInit.IsHtmlFileExist(loc_Cmn.CombineUrl(Paths.BaseAnimatedAusUri, _
            My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
            My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

            If loc_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loc_readyState
            End If

            ' Opens the shared container, titled from the unit resources, which Init, Test and
            ' TestComplete depend on.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Exceptions of other types are wrapped with 74542078 and logged through
            ' Trace.TraceError before being rethrown.
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888004_PreInit_Error}
            Trace.TraceError("Error : " + loc_WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loc_WAEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim loc_Cmn As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Reuses the URL checked in PreInit so the container shows the page that was found to
            ' exist.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(loc_Cmn.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                            My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
           My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888004_Init_Error}
            Trace.TraceError("Error : " + loc_WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loc_WAEx
        Finally
            loc_Cmn = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' A normal exit always returns Ok, and the outcome is written only into result, which is
    ''' always replaced by a new instance.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New AssignedUnit.Result
            ' The reply is converted with CBool: true gives 100 and false gives 0. A reply that
            ' cannot be converted is wrapped with error number 74542082.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Picks the message from the score: 0 gets the response hint and 100 the
            ' congratulation text.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888004_Test_Error}
            Trace.TraceError("Error : " + loc_WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loc_WAEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Releases the container opened in PreInit; base TestComplete runs only after this
            ' succeeds.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888004_TestComplete_Error}
            Trace.TraceError("Error : " + loc_WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loc_WAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

End Class
