' Runs one HTML-based assigned unit through its lifecycle: it checks that a container page exists,
' opens the application's HTML container and loads the page into it, scores the answer from a flag
' the page exposes, then closes the container. PreInit and Init each build the same URL from the
' component's base animated-unit URI, a reference resource and a file-name resource. PreInit is
' where the container is opened, and Init, Test and TestComplete reach it afterwards through
' My.Component.ApplicationManager. Every phase traces entry and exit, passes
' WindowsApplicationException through unchanged and wraps any other exception in one carrying that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x888001
    Inherits AssignedUnitModel

#Region " Enumerations internes au composant"
    ''' <summary>
    ''' One error number per phase, set on the wrapping exception so a logged failure shows which
    ''' phase failed; the values are consecutive and AU4x888002 continues the series, which keeps
    ''' the numbers of the two units distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888001_preinit_error = 64510613
        AU4x888001_init_error = 64510614
        AU4x888001_initcomplete_error = 64510615
        AU4x888001_pretest_error = 64510616
        AU4x888001_test_error = 64510617
        AU4x888001_testcomplete_error = 64510618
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
    ''' Shadows the base Paths with the component's own Paths type so BaseAnimatedAusUri can be
    ''' read; getter and setter both work on the inherited pioPaths field, so the two views share
    ''' one value.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another paths type; a
            ' Nothing field comes back as Nothing, and reading BaseAnimatedAusUri from it then
            ' fails inside PreInit or Init, where it is wrapped with that phase's number.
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
            Dim lblnIsReady As ReadyState = My.Component.PreInit.IsHtmlFileExist(lclsTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            ' Any state other than Ok is handed back as it is, without opening the container or
            ' calling MyBase.PreInit, so the trace is closed here before the early return.
            If lblnIsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lblnIsReady
            Else
                ' Opens the shared container under this unit's resource title; Init loads the page
                ' into it, Test queries it and TestComplete closes it.
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException from deeper code is rethrown by the clause above, so
            ' its own error number is kept; only other exceptions get the preinit number and a log
            ' entry.
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_preinit_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lclsEx
        Finally
            lclsTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after the file check returned Ok and the container was opened; the final
        ' state then comes from the base class.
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
            ' The URL is rebuilt exactly as in PreInit, so both must stay in step or the page that
            ' was checked would differ from the page that is loaded.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(lclsTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_init_error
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
    ''' Nothing is done in this phase; it only traces and returns the base class state, keeping the
    ''' same error handling shape as the other phases.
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
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_initcomplete_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lclsEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PRETEST"
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' rien à faire
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_pretest_error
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
            ' Because result is ByRef, a fresh Result replaces whatever the caller passed in, so
            ' no earlier score or message survives.
            result = New Result
            ' Reads the Bravo variable from the element named flash: a value CBool reads as True,
            ' such as "True" or 1, gives 100, while "False" or 0 gives 0; text CBool cannot
            ' convert raises InvalidCastException, which the general catch wraps with the test
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Only 0 and 100 can occur, so these two messages cover every outcome.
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
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_test_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lclsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns Ok itself instead of the base class state; pass or
        ' fail travels only in result.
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
            ' Closes the container opened in PreInit; a failure here is wrapped with the
            ' testcomplete number.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lclsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            lclsEx.ErrorNumber = enuExceptionNumber.AU4x888001_testcomplete_error
            Trace.TraceError("Error : " & lclsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lclsEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
