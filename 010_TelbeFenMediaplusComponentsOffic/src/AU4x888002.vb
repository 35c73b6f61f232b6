' Drives a second HTML-based assigned unit through the same lifecycle as AU4x888001: PreInit
' confirms the container page exists and opens the application's HTML container, Init loads the
' page, Test reads a pass flag from the page and TestComplete closes the container. The page URL
' is assembled twice, in PreInit and in Init, from the base animated-unit URI plus two resource
' strings, so the resource values decide which page this unit shows. Each phase traces its entry
' and exit, lets WindowsApplicationException through unchanged and wraps anything else with a
' phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x888002
    Inherits AssignedUnitModel

#Region " Enumerations internes au composant"
    ''' <summary>
    ''' Consecutive numbers following on from those of AU4x888001, one per phase, so a logged error
    ''' identifies both the unit and the phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888002_preinit_error = 64510619
        AU4x888002_init_error = 64510620
        AU4x888002_initcomplete_error = 64510621
        AU4x888002_pretest_error = 64510622
        AU4x888002_test_error = 64510623
        AU4x888002_testcomplete_error = 64510624
    End Enum
#End Region

    Public Sub New()
        MyBase.New()
    End Sub
#Region "Proprietes"
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "REDEFINITION DES PROPRIETES"
    ''' <summary>
    ''' Gives typed access to the inherited pioPaths field as the component's Paths type; setting it
    ''' changes the value the base class sees too.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Throws InvalidCastException when pioPaths holds a different paths type; Nothing
            ' passes through and fails later, when BaseAnimatedAusUri is read in PreInit or Init.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "PREINIT"
    ''' <summary>
    '''   Effectue un controle minimum avant de continuer l'exécution (ex : test de fichiers, ...). 
    '''   <p>Token = "PreInit"</p>
    ''' </summary>
    ''' 
    Public Overrides Function PreInit() As ReadyState

        Dim lclsTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The existence check also receives Resources, and its ReadyState decides whether the
            ' unit may go on.
            Dim lblnIsReady As ReadyState = My.Component.PreInit.IsHtmlFileExist(lclsTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            ' A non-Ok state ends PreInit at once: the container is not opened and MyBase.PreInit
            ' is skipped, so FinTrace must be called here.
            If lblnIsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lblnIsReady
            Else
                ' Opens the shared container that the later phases use, titled with this unit's
                ' resource title.
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Only exceptions other than WindowsApplicationException reach this clause; they are
            ' logged and rethrown with the preinit number.
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_preinit_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lclsEx
        Finally
            lclsTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base class result is used only on the success path.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "INIT"
    ''' <summary>
    '''  Initialise l'UA
    ''' </summary>
    ''' 
    Public Overrides Function Init() As ReadyState

        Dim lclsTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Points the container opened in PreInit at the same URL PreInit checked; change both
            ' lines together.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(lclsTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_init_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lclsEx
        Finally
            lclsTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function
#End Region

#Region "deInit"
    ''' <summary>
    ''' Only traces entry and exit and returns the base class state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' rien à faire
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_initcomplete_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lclsEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PRETEST"
    ''' <summary>
    ''' Same as InitComplete: nothing but tracing before returning the base class state.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' rien à faire
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_pretest_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lclsEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region "TEST"
    ''' <summary>
    '''  Controle si la réponse données est juste
    ''' </summary>
    '''
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Result
            ' For example, a Bravo value of "True" scores 100 and "False" scores 0; a value CBool
            ' cannot convert raises an exception that is wrapped with the test number, and result
            ' then keeps the empty Result created above.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The score is either 0 or 100, so the wrong-answer message and the well-done message
            ' cover every case.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp") ' réponse fausse
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_test_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lclsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok even when the answer is wrong; the verdict is carried only by result's score
        ' and message.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    '''  Libére les ressources
    ''' </summary>
    ''' 
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened in PreInit; an error here is wrapped with the
            ' testcomplete number.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888002_testcomplete_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lclsEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
