Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Assessment unit with the same lifecycle as AU2x888011. It reads the same resource keys, so
''' which exercise opens and which messages appear depend only on the values Resources returns
''' for this unit.
''' </summary>
Friend Class AU2x888012
    Inherits AssignedUnitModel


    ' Numéros d'erreurs dans cette classe (pour ne pas avoir deux exceptions différentes avec le meme numéro d'erreur)
    Private Enum enuexceptionnumber
        ''' <summary>
        ''' The codes 74532219 to 74532224 follow directly after AU2x888011's range. Each phase
        ''' has its own number, so a traced failure points to one class and one phase.
        ''' </summary>
        AU2x888012_preinit_error = 74532219
        AU2x888012_init_error = 74532220
        AU2x888012_initcomplete_error = 74532221
        AU2x888012_pretest_error = 74532222
        AU2x888012_test_error = 74532223
        AU2x888012_testcomplete_error = 74532224
    End Enum

    ' Type d'AU
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ' Référence à l'animated AU
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ' Path object
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Avant l'init, donc dans le contexte du serveur, on a accés aux ressources de l'AU.
    ''' à ce moment là, on initialise le resourceManager de Powerpoint
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The URL joins BaseAnimatedAusUri, the Var_AnimComp_Reference value and the
        ' HtmlContainer_FileName value in that order. Init must build exactly the same URL, or
        ' it would open a file this check never looked at.
        Dim oState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common()

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Already wrapped exceptions are rethrown as they are. Only other exceptions get a new
        ' number, and that depends on this Catch order.
        Try
            ' on verifie que le fichier html existe
            oState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            ' si le fichier n'existe pas, on sort (une custom page va apparaitre grace au state retourné
            ' par la fonction)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' This early exit skips the closing FinTrace below, so it has its own.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                ' The caller receives the check's own state, and neither the container nor
                ' MyBase.PreInit is touched.
                Return oState
            End If

            ' Initialisation de l'Html Container. 
            ' Pas de path "OtherFiles" pour cette AU.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            'deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            'pas encore trairtée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            ' This code tags only failures raised in PreInit, with the cause kept as the inner
            ' exception.
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_preinit_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the file exists and the container is initialised.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' A l'init, les ressources ne sont plus acceccibles:
    ''' chargement de la flash dans le WebBrowser.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' SetContentPath relies on the container that PreInit created.
        Try

            ' On navigue sur la flash de l'AU.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            'deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            'pas encore traitée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_init_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        Finally
            oCommon = Nothing
        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Turns saving off for this unit before the base InitComplete runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Pas de sauvegarde sur cet AU
            My.Component.InitComplete.testSave = False

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            'pas encore traitée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_initcomplete_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' This only traces and wraps errors around the base pre-test.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' Deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Pas encore traitée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_pretest_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' Enfin on la lance pour notifier un problème.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Puis on relance l'execution par defaut
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Returns Ok itself instead of calling the base Test, after filling result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The ByRef assignment replaces the caller's Result immediately, so a failure
            ' below still leaves the caller holding this new, unscored object.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' The flag becomes a score of exactly 100 or 0. A Nothing value converts to False
            ' and scores 0, and a value CType cannot turn into a Boolean ends in the wrapped
            ' test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)

            ' A score of 0 selects the Html_Response_A_AnimComp text, and any other score
            ' selects Html_WellDone_AnimComp.
            If result.Score = 0 Then

                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")

            Else

                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")

            End If

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            'deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            'pas encore traitée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_test_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Annule le test par defaut
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container first. An exception while closing prevents MyBase.TestComplete from
    ''' running.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Ferme le HtmlContainer
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'deja traitée, on relance
            Throw

        Catch oEx As System.Exception

            Dim oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            'pas encore traitée, on wrap dans une autre exception: pourra afficher une page d'erreur customisé
            oException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oException.ErrorNumber = enuexceptionnumber.AU2x888012_testcomplete_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

End Class
