''' <summary>
''' Drives an HTML-hosted animated exercise through the plugin lifecycle. PreInit confirms the page
''' exists under the animated-units base URI and has the application manager open an HTML container.
''' Init loads the page, Test scores the attempt from the "Bravo" variable of the page's "flash"
''' element, and TestComplete closes the container. Because Init and Test act on the container
''' PreInit set up, the phases assume that order. Every phase traces its start and end, rethrows
''' WindowsApplicationException as is, and wraps other exceptions with a phase-specific number from
''' enuExceptionNumber.
''' </summary>
Class AU4x888014
    Inherits AssignedUnitModel

#Region " Constructors "

#End Region

#Region " Properties "
    ''' <summary>
    ''' Type de l'assigned unit
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Identifiant unique de l'assigned unit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides, rather than overrides, the base member of this name, so a base-typed
    ''' reference does not reach this property. The getter's CType throws InvalidCastException if
    ''' pioPaths holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Overridable methods "
    ''' <summary>
    ''' A non-Ok existence result is handed straight back, which skips both opening the container
    ''' and the base PreInit. When the page is found, the base PreInit decides the returned state.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New AssignedUnits.Tools.Common
        Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The URL is built from the base animated-units URI plus two resource values, the
            ' component reference and the container file name. Init builds the identical URL, so
            ' the two must stay in step.
            ReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Returning here still runs the Finally block that clears objCommon.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' Only reached when the page exists; the resources' Title is passed for the container.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_preinit_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
            objCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Loads the page verified in PreInit into the container. It returns no failure state of its
    ''' own, so problems arrive only as exceptions tagged with the Init number.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New AssignedUnits.Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_init_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            objCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Traces around the base InitComplete and returns its result.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_initcomplete_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Traces around the base PreTest and returns its result.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_pretest_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' The caller's result is always replaced by a fresh Result through ByRef. The success path
    ''' returns Ok directly without consulting the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' CBool decides the score: a page value of True or "true" gives 100, and False or "0"
            ' gives 0. A value CBool cannot convert, such as "yes", throws and is reported with
            ' the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' With only 0 or 100 possible, 0 gets the Html_Response_A_AnimComp message and 100
            ' gets the Html_WellDone_AnimComp message, both fetched with GetBaseStringValue.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_test_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        End Try

        ' The trailing "Ok" is traced only when scoring completed without an exception.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container opened in PreInit before returning the base TestComplete result.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888014_testcomplete_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#Region " Enumeration "
    ''' <summary>
    ''' One private number per phase is attached to wrapped exceptions, letting a logged error point
    ''' to the failing phase of this class. The six values are all distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888014_preinit_error = 64510742
        AU4x888014_init_error = 64510744
        AU4x888014_initcomplete_error = 64510745
        AU4x888014_pretest_error = 64510747
        AU4x888014_test_error = 64510748
        AU4x888014_testcomplete_error = 64510749
    End Enum
#End Region

End Class
