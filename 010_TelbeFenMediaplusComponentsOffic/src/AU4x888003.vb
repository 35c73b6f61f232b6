' Runs one HTML-type assigned unit through its lifecycle phases, tracing entry and exit of each.
' PreInit builds the page URL from the animated-units base URI and two resource strings, checks
' that the page exists, and opens the application-wide HTML container. Init loads that same URL
' into the container, so PreInit must succeed first. Test reads the page's "Bravo" variable to
' score 100 or 0, and TestComplete closes the container. Any exception that is not a
' WindowsApplicationException is wrapped with an error number specific to the phase.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports AuC = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1

Friend Class AU4x888003
    Inherits AssignedUnitModel

#Region "Constantes"
    ''' <summary>
    ''' Each phase has its own error number, set on the wrapping exception so that a logged failure
    ''' identifies both this unit and the phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888003_preinit_error = 64510625
        AU4x888003_init_error = 64510626
        AU4x888003_initcomplete_error = 64510627
        AU4x888003_pretest_error = 64510628
        AU4x888003_test_error = 64510629
        AU4x888003_testcomplete_error = 64510630
    End Enum
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property [Guid]() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base pioPaths field. The getter's DirectCast throws
    ''' InvalidCastException if that field holds anything other than a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes Publiques"

    ''' <summary>
    ''' A non-Ok state from the existence check is returned unchanged, which skips both the
    ''' container setup and MyBase.PreInit. The base phase is consulted only after a successful
    ''' check.
    ''' </summary>
    Public Overrides Function PreInit() As AuC.ReadyState
        Dim myCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oRs As AuC.ReadyState

            ' Init rebuilds this exact URL from the same resource keys, so changing a key here
            ' must be mirrored there.
            oRs = My.Component.PreInit.IsHtmlFileExist(myCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            If oRs.ReadyState <> AuC.ReadyState.enuReadyState.Ok Then
                ' FinTrace is called on the early return and in both catches, so every DebutTrace
                ' gets a matching exit record.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRs
            End If

            ' Creates the container that Init, Test and TestComplete later reach through
            ' ApplicationManager.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Application exceptions keep their own error number and stack; only other exceptions
            ' are wrapped below.
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_preinit_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        Finally
            myCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AuC.ReadyState
        Dim myCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Points the container opened in PreInit at the page checked there. Any failure here
            ' is reported under init_error unless it is already an application exception.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(myCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_init_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            myCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_initcomplete_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_pretest_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces the caller's result with a new instance. The container calls GetVariable on the
    ''' element named flash, and CBool turns the reply into a score: a true value gives 100, while
    ''' false or Nothing gives 0. A reply CBool cannot convert raises InvalidCastException, which is
    ''' wrapped as test_error. Unlike the other phases, this one returns its own Ok state instead of
    ''' the base result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnitInterfaces.Result) As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New AssignedUnitInterfaces.Result
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' A score of 0 selects the response message and 100 selects the well-done one. Both
            ' are read from the base string table.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_test_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        End Try
        ' Only the success path adds "Ok" to the exit trace.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AuC.ReadyState(AuC.ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Releases the container opened in PreInit; if closing fails, MyBase.TestComplete is
            ' not reached.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888003_testcomplete_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

End Class
