''' <summary>
''' Runs one HTML-based assigned unit through the lifecycle of AssignedUnitModel: PreInit confirms
''' the page exists and initialises the shared HTML container, Init loads that page into it, Test
''' reads a flag from the page and turns it into a score, and TestComplete closes the container.
''' Init, Test and TestComplete all act on the HtmlContainer held by
''' My.Component.ApplicationManager. Every phase brackets its work with DebutTrace and FinTrace and
''' wraps unexpected exceptions with a phase-specific number from enuExceptionNumber.
''' </summary>
Friend Class AU4x888015
    Inherits AssignedUnitModel

#Region " Propriétés "

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the inherited pioPaths field as Component.Paths so BaseAnimatedAusUri is
    ''' reachable; DirectCast throws InvalidCastException if pioPaths holds another type, while
    ''' Nothing passes through unchanged. Because it Shadows, callers using a base-typed reference
    ''' get the base property.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' The page URL joins BaseAnimatedAusUri with the Var_AnimComp_Reference and
    ''' HtmlContainer_FileName resource strings; Init rebuilds exactly the same URL, so a change
    ''' here must be repeated there.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioCommon As New Tools.Common

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Controle de la présence du fichier html 
            '--------------------------------------------
            Dim oReadyState = My.Component.PreInit.IsHtmlFileExist(ioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' Any state other than Ok goes back to the caller unchanged and the container is never
            ' initialised; Finally still clears ioCommon on this early return.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            Call My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Application exceptions already carry their own number, so after closing the trace
            ' they are rethrown with plain Throw, which keeps the original stack.
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, tagged
            ' AU4x888015_preinit_error and logged before being thrown; FinTrace runs first so the
            ' trace opened by DebutTrace is closed on this path too.
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_preinit_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oNewEx
        Finally
            'Libere la varaible
            '-----------------------
            ioCommon = Nothing
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioCommon = New Tools.Common

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Loads into the container the same page whose presence PreInit checked.
            Call My.Component.ApplicationManager.HtmlContainer.SetContentPath(ioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_init_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oNewEx
        Finally
            'Libere la varaible
            '------------------------
            ioCommon = Nothing
        End Try
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_initcomplete_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oNewEx
        End Try
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_pretest_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Resultat
            '----------
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Calls GetVariable with argument Bravo on the page member named flash; CBool maps the
            ' returned value to pass or fail, so the score is only ever 100 or 0, with Nothing
            ' counting as 0. A value CBool cannot convert throws and is reported under
            ' AU4x888015_test_error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)
            ' Both message keys are read with GetBaseStringValue, unlike the URL parts, which use
            ' GetStringValue.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_test_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok is returned whatever the score, since pass or fail travels in result; the base Test
        ' is not called.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Closes the container, so anything read from the page must be done in Test before this
        ' phase.
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' on ferme le navigateur
            '-------------------------
            Call My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888015_testcomplete_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Types "

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, 64510750 to 64510755 in lifecycle order; AU4x888016 continues at
        ''' 64510756, so a new number here must stay clear of that range.
        ''' </summary>
        AU4x888015_preinit_error = 64510750
        AU4x888015_init_error = 64510751
        AU4x888015_initcomplete_error = 64510752
        AU4x888015_pretest_error = 64510753
        AU4x888015_test_error = 64510754
        AU4x888015_testcomplete_error = 64510755
    End Enum

#End Region

End Class
