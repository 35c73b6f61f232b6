Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Assessment unit that runs the base lifecycle in order: PreInit, Init, InitComplete, PreTest,
''' Test, TestComplete. Each override opens a trace with DebutTrace and calls FinTrace on every
''' exit path, so trace starts and ends stay paired.
''' </summary>
Friend Class AU2x888011
    Inherits AssignedUnitModel


    ' Numéros d'erreurs dans cette classe (pour ne pas avoir deux exceptions différentes avec le meme numéro d'erreur)
    Private Enum enuexceptionnumber
        ''' <summary>
        ''' The six codes 74532213 to 74532218 are consecutive, and AU2x888012 continues at
        ''' 74532219. A new code here must not reuse any value in either range.
        ''' </summary>
        AU2x888011_preinit_error = 74532213
        AU2x888011_init_error = 74532214
        AU2x888011_initcomplete_error = 74532215
        AU2x888011_pretest_error = 74532216
        AU2x888011_test_error = 74532217
        AU2x888011_testcomplete_error = 74532218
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
        ' The exercise URL is built from BaseAnimatedAusUri, then the Var_AnimComp_Reference
        ' value, then the HtmlContainer_FileName value. Init builds the same URL, so both must
        ' keep the same three parts in the same order.
        Dim oState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common()

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A WindowsApplicationException is rethrown with a bare Throw so its error number and
        ' stack trace stay intact. Its Catch must stay before the System.Exception one, which
        ' would otherwise wrap it a second time.
        Try
            ' on verifie que le fichier html existe
            oState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            ' si le fichier n'existe pas, on sort (une custom page va apparaitre grace au state retourné
            ' par la fonction)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is needed here because this return skips the one at the end of the
                ' method.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                ' A non-Ok state goes back unchanged, so the HTML container is never
                ' initialised and MyBase.PreInit is not run.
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
            ' The number identifies the failing phase, and the original exception stays
            ' reachable as the inner exception.
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_preinit_error
            Trace.TraceError("Error : " & oException.ToString)

            ' Trace
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            'enfin on la lance pour notifier un probleme.
            Throw oException

        End Try

        ' Trace
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after the file check passed and the container was
        ' initialised.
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

        ' This only points the container at the exercise URL, so the container must already
        ' exist from PreInit.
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
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_init_error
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
    ''' The unit has nothing to save, and the flag is set before the base InitComplete runs.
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
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_initcomplete_error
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
    ''' This adds nothing to the base pre-test beyond tracing and the error wrapping.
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
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_pretest_error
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
    ''' Scores the exercise from the animation's success flag and returns Ok without running the
    ''' base test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Because result is ByRef, the caller's variable points at this new Result at
            ' once, even if the read below throws.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' The value read through InvokeMember is converted with CType. Nothing becomes
            ' False and scores 0, and a value that cannot become Boolean throws and is wrapped
            ' with the test error number. Only 100 or 0 is ever set.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)

            ' The message is chosen from the score, so it always agrees with it:
            ' Html_Response_A_AnimComp for 0, Html_WellDone_AnimComp for 100.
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
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_test_error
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
    ''' Closes the HTML container before the base TestComplete runs. If closing throws, the base
    ''' step does not run.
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
            oException.ErrorNumber = enuexceptionnumber.AU2x888011_testcomplete_error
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
