''' <summary>
''' Implements an HTML assigned unit whose phases revolve around one shared container: the page
''' location is derived from the resources and the animated-units base URI, verified, then loaded;
''' the score is later pulled from the running page, and the container is closed at the end. State
''' passes between phases through My.Component.ApplicationManager.HtmlContainer, since this class
''' declares no fields of its own. Error handling is uniform: WindowsApplicationException is
''' rethrown as is, and anything else becomes one carrying a number specific to class and phase.
''' </summary>
Friend Class AU4x888016
    Inherits AssignedUnitModel

#Region " Propriétés "

    ''' <summary>
    ''' Always reports Html as the unit type.
    ''' </summary>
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
    ''' Typed view over the inherited pioPaths; the setter stores any Component.Paths, and the
    ''' getter's DirectCast fails with InvalidCastException if pioPaths holds some other type.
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
    ''' PreInit ends early with the ready state from IsHtmlFileExist when the page is not found,
    ''' which also skips InitHtmlContainer; only when the check reports Ok is the container created
    ''' and the base PreInit consulted.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' ioCommon is only needed to build the URL; the Finally block clears it on every exit,
        ' including the early return.
        Dim ioCommon As New Tools.Common

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Controle de la présence du fichier html 
            '--------------------------------------------
            Dim oReadyState = My.Component.PreInit.IsHtmlFileExist(ioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            Call My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wrapping keeps the original exception as inner exception, so the Trace.TraceError
            ' log shows both the phase message and the root cause, under AU4x888016_preinit_error.
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_preinit_error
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

            ' Init does not check again that the page exists; it relies on PreInit having done so
            ' for the URL built the same way from Var_AnimComp_Reference and
            ' HtmlContainer_FileName.
            Call My.Component.ApplicationManager.HtmlContainer.SetContentPath(ioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_init_error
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
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_initcomplete_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Beyond the trace bracket and error wrapping, the ready state here is the base
        ' InitComplete result; PreTest below follows the same shape.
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
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_pretest_error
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
            ' The score is binary: the page's Bravo variable, fetched through GetVariable on the
            ' flash member, is converted by CBool, so True yields 100 and False or Nothing yields
            ' 0. For example a returned text true scores 100, while text CBool cannot convert
            ' throws and ends up wrapped as AU4x888016_test_error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)
            ' A zero score gets the Html_Response_A_AnimComp message and any other score the
            ' well-done message, both from the base resource strings.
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
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_test_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns a fresh Ok ready state rather than MyBase.Test, so a failed answer is still a
        ' successful test run.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The container is closed here rather than in Test, so the page stays open until the
        ' lifecycle reaches TestComplete.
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
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x888016_testcomplete_error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Once the container is closed, the base TestComplete supplies the final ready state.
        Return MyBase.TestComplete()

    End Function


#End Region

#Region " Types "

    ''' <summary>
    ''' Enumération des numéros d'erreur pour cette classe
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Numbering continues directly from AU4x888015, which ends at 64510755, giving 64510756 to
        ''' 64510761 here, one per lifecycle phase in order.
        ''' </summary>
        AU4x888016_preinit_error = 64510756
        AU4x888016_init_error = 64510757
        AU4x888016_initcomplete_error = 64510758
        AU4x888016_pretest_error = 64510759
        AU4x888016_test_error = 64510760
        AU4x888016_testcomplete_error = 64510761
    End Enum

#End Region

End Class
