' Runs one HTML-based unit through the host's staged lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, then TestComplete. PreInit checks resources and that the page exists, then opens
' the shared HTML container. Init loads that page into the container, Test scores the run from a
' flag in the page, and TestComplete closes the container. The container lives on
' My.Component.ApplicationManager, so it must be opened before Init or Test use it. Each stage
' with a Try block rethrows WindowsApplicationException unchanged and wraps any other exception
' with its own error number.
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
Friend Class AU7x888003 : Inherits AssignedUnitModel

#Region " Declarations "

#Region " Public "
    ''' <summary>
    ''' Implicit members count up from 74542071, so Init is 74542072, InitComplete 74542073 and
    ''' PreTest 74542074. Test is fixed at 74542076 and TestComplete follows at 74542077, just below
    ''' the 74542078 where AU7x888004 starts.
    ''' </summary>
    Private enum enuExceptionNumber
        AU7x888003_PreInit_Error = 74542071
        AU7x888003_Init_Error
        AU7x888003_InitComplete_Error
        AU7x888003_PreTest_Error
        AU7x888003_Test_Error = 74542076
        AU7x888003_TestComplete_Error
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
    ''' Narrows the inherited Paths so BaseAnimatedAusUri can be reached. DirectCast throws
    ''' InvalidCastException if the base holds another Paths type, and callers using a base-typed
    ''' reference skip this Shadows member.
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
    ''' Runs three gates in order and returns the first ReadyState that is not Ok, so the host sees
    ''' why setup stopped. The base PreInit runs only after all three gates pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loc_Cmn As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim loc_readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If loc_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return loc_readyState
            End If

            ' The URL is the base URI plus the reference variable plus the container file name.
            ' Init builds the same URL, so a key changed here must change there too.
            loc_readyState = My.Component.PreInit.IsHtmlFileExist(loc_Cmn.CombineUrl(Paths.BaseAnimatedAusUri, _
            My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
            My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            If loc_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loc_readyState

            End If
            ' Later code reads ApplicationManager.HtmlContainer, and this call is what prepares
            ' it; an early return above skips it.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888003_PreInit_Error}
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
            ' Loads the page whose existence PreInit checked into the container that PreInit
            ' opened.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(loc_Cmn.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                            My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
          My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888003_Init_Error}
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
    ''' Returns Ok whenever no exception occurs; pass or fail is carried only in result, which is
    ''' always replaced by a new instance.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New AssignedUnit.Result
            ' CBool converts the page's "Bravo" reply, so true scores 100 and false scores 0. A
            ' reply it cannot convert is wrapped with error number 74542076.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888003_Test_Error}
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
            ' Closes the container from PreInit; the base TestComplete runs only if this succeeds.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loc_WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x888003_TestComplete_Error}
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
