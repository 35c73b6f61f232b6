' Shows an animated HTML page in the application's HTML container and scores the user from a
' variable read back out of that page. PreInit checks that the page file exists and then
' initialises the container. Init loads the page into the container, Test reads the page's "Bravo"
' variable to give a score of 100 or 0 with a matching message, and TestComplete closes the
' container. Each lifecycle method passes a WindowsApplicationException through unchanged and
' wraps any other exception with its own error number, closing its trace on every exit.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Diagnostics
Friend Class AU2x688002
    Inherits AssignedUnitModel

#Region "Initialisation"
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so code holding this object through
    ''' a base-class reference does not use this accessor. Both accessors read and write the
    ''' pioPaths field.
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

#Region "Interface"

    Public Overrides Function [PreInit]() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim bResult As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim strHtmlFilePath As String
            ' The page path is the base URI joined with two resource values, the reference folder
            ' and the container file name. Init rebuilds the same path, so the two must stay in
            ' step.
            strHtmlFilePath = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            bResult = My.Component.PreInit.IsHtmlFileExist(strHtmlFilePath, Resources)
            ' When the file check is not Ok, its ReadyState goes straight back to the caller and
            ' the container is never initialised.
            If bResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return bResult
            End If

            ' The container is titled from the resources and must exist before Init, Test and
            ' TestComplete use it.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            erreur.ErrorNumber = enuexceptionnumber.AU2x688002_PreInit_Error
            Trace.TraceError("Error : " + erreur.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw erreur
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' After a successful check, the result comes from the base class rather than from the file
        ' check.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function [Init]() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The inner Try does the wrapping and rethrowing, and the outer Finally releases
            ' oCommon on both the normal and the exception path.
            Try
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
                erreur.ErrorNumber = enuexceptionnumber.AU2x688002_Init_Error
                Trace.TraceError("Error : " + erreur.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw erreur
            End Try
        Finally
            oCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' InitComplete's only work is to clear this flag before handing over to the base
            ' class.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            erreur.ErrorNumber = enuexceptionnumber.AU2x688002_InitComplete_Error
            Trace.TraceError("Error : " + erreur.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw erreur
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            erreur.ErrorNumber = enuexceptionnumber.AU2x688002_PreTest_Error
            Trace.TraceError("Error : " + erreur.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw erreur
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' PreTest adds only tracing and error wrapping around the base implementation.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Result is ByRef, so the caller receives a fresh Result object, even though a later
            ' failure leaves it only partly filled.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' This calls GetVariable on the page's "flash" member for "Bravo" and converts the
            ' reply with CBool. True gives 100 and False gives 0. A reply that CBool cannot
            ' convert, such as a non-boolean string, throws and is wrapped with the Test error
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' The score can only be 0 or 100, so testing for 0 is enough to choose the failure
            ' message over the well-done message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            erreur.ErrorNumber = enuexceptionnumber.AU2x688002_Test_Error
            Trace.TraceError("Error : " + erreur.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw erreur
        End Try
        ' Unlike the other phases, Test builds its own Ok state and does not defer to the base
        ' class.
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' This closes the container that PreInit initialised, so nothing can be read from the
            ' page after this call.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            erreur.ErrorNumber = enuexceptionnumber.AU2x688002_TestComplete_Error
            Trace.TraceError("Error : " + erreur.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw erreur
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Errors handling"
    ''' <summary>
    ''' Each lifecycle method has its own consecutive error number, so a logged error shows which
    ''' phase of this unit failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688002_PreInit_Error = 22493134
        AU2x688002_Init_Error = 22493135
        AU2x688002_InitComplete_Error = 22493136
        AU2x688002_PreTest_Error = 22493137
        AU2x688002_Test_Error = 22493138
        AU2x688002_TestComplete_Error = 22493139
    End Enum
#End Region

End Class
