''' <summary>
''' Runs an HTML-hosted animated exercise through the plugin lifecycle phases. PreInit checks that
''' the page exists under the animated-units base URI and asks the application manager to open an
''' HTML container. Init loads that page into the container. Test reads the page's "Bravo" variable
''' from its "flash" element to score the attempt, and TestComplete closes the container. Init and
''' Test work on the container that PreInit set up, so they expect PreInit to have run first. Each
''' phase brackets its work with start and end trace calls, rethrows WindowsApplicationException
''' untouched, and wraps any other exception with a number from enuExceptionNumber that names the
''' phase.
''' </summary>
Class AU4x888013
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
    ''' Shadows hides the base member of the same name rather than overriding it, so only code that
    ''' sees the object as this class gets this typed view. The getter casts the inherited pioPaths
    ''' field, and CType raises InvalidCastException if that field holds something that is not a
    ''' Component.Paths.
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
    ''' When the existence check is not Ok, its state is returned unchanged, and both container
    ''' set-up and the base PreInit are skipped. Otherwise the container is opened and the base
    ''' PreInit result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New AssignedUnits.Tools.Common
        Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The page URL joins the base animated-units URI, the Var_AnimComp_Reference resource
            ' value and the HtmlContainer_FileName resource value. Init rebuilds the same URL, so
            ' any change here must be made there too.
            ReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The Finally block still clears objCommon on this early return.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' Reached only when the page exists, so no container is opened for a missing page; the
            ' window is titled with the resources' Title.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_preinit_error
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
    ''' Points the container opened in PreInit at the page checked there. There is no readiness
    ''' check here, so a failure shows up as an exception tagged with the Init number rather than as
    ''' a non-Ok state.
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
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_init_error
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
    ''' Only traces around the base InitComplete, whose result it returns.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_initcomplete_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Only traces around the base PreTest, whose result it returns.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_pretest_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Always replaces the ByRef result with a new Result, so whatever the caller passed in is
    ''' discarded. On success it returns Ok itself and never calls the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' CBool converts the value read from the page: a value that reads as True, such as the
            ' string "true", scores 100, while False or "0" scores 0. A value CBool cannot
            ' convert, such as "yes", throws and is wrapped with the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' Score can only be 0 or 100 here. A score of 0 gets the Html_Response_A_AnimComp text
            ' and 100 gets the Html_WellDone_AnimComp text, both read with GetBaseStringValue
            ' rather than the GetStringValue used for the URL parts.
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
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_test_error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        End Try

        ' The extra "Ok" argument is traced only on this successful path.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the HTML container opened in PreInit, then returns the base TestComplete result.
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
            oEx.ErrorNumber = enuExceptionNumber.AU4x888013_testcomplete_error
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
    ''' Private numbers, one per phase, set on wrapped exceptions so that a logged number shows
    ''' which phase of this class failed. The six values are all distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888013_preinit_error = 64510730
        AU4x888013_init_error = 64510732
        AU4x888013_initcomplete_error = 64510733
        AU4x888013_pretest_error = 64510735
        AU4x888013_test_error = 64510736
        AU4x888013_testcomplete_error = 64510738
    End Enum
#End Region

End Class
