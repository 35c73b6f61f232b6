Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook
Friend Class AU7x888009
Inherits AssignedUnitModel

    'Bravo non redonné sur les animations Flash
	
    Private userParameters As New UserParameters

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' This gives a typed view of the base Paths. DirectCast throws if the base holds any other
    ''' Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Each phase has its own error number, which keeps the logged errors of the phases apart.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x888009_PreInit_Error = 74542108
        AU7x888009_Init_Error = 74542109
        AU7x888009_InitComplete_Error = 74542110
        AU7x888009_PreTest_Error = 74542111
        AU7x888009_Test_Error = 74542112
        AU7x888009_TestComplete_Error = 74542113
    End Enum
    ''' <summary>
    ''' pré-init de la classe
    ''' </summary>
    ''' <returns>Etat de préparation de la classe</returns>
    Public Overrides Function PreInit() As ReadyState

        Dim outils As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'instanciation du composant
            '***************************
            Dim etat As ReadyState
            etat = My.Component.PreInit.initAU(Me.Resources)
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return etat
            End If

            ' This path must stay identical to the one opened in Init, or the existence check and
            ' the page actually loaded will differ.
            etat = My.Component.PreInit.IsHtmlFileExist(outils.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                       New String() {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                     My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))

            ' A non-Ready state from either check returns before the HTML container hook is set up
            ' and before the base PreInit runs.
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return etat
            End If

            'initialisation du hook du container HTML servant a héberger le flash
            '********************************************************************
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch apEx As WindowsApplicationException
            ' An application exception is rethrown unchanged so that its own error number
            ' survives.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's number, so a logged number points
            ' to the failing phase.
            Dim apEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            apEx.ErrorNumber = enuexceptionnumber.AU7x888009_PreInit_Error
            Trace.TraceError("Error : " & apEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw apEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when both checks passed and the container hook is set.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim outils As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' This opens the container at the page whose existence PreInit checked.
        Try
            'Ouverture du container HTML
            '***************************
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(outils.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                     New String() {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                   My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))

        Catch apEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim apEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            apEx.ErrorNumber = enuexceptionnumber.AU7x888009_Init_Error
            Trace.TraceError("Error : " & apEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw apEx
        Finally
            ' The Finally block runs on every path, including the rethrows.
            outils = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    '*****************************************
    ' Animations flash et bravo non redonné à la fin de l'animation
    'Raison : le flash n'affiche plus le bravo donc il a fallut passer par un test et un retour
    '         de score mais le problème est que le func retournre un scrore, du coup il faut le
    '         passer par référence.
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' prétest de la classe
    ''' </summary>
    ''' <returns>Etat de préparation de la classe</returns>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <returns>Etat de préparation de la classe</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The caller's result is replaced before the Flash call, so if the call fails the
            ' caller holds this new Result rather than its earlier one.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            '***********************************************
            ' Animations flash et bravo non redonné à la fin de l'animation
            'Raison : SOF pour empêcher retour score = 0 et mauvais feed back dans le cas ou la 
            '         l'animation contient le bravo dans la dernière image. Comment faire autrement.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)

            ' The score can only be 0 or 100, so zero means the animation never reached its Bravo
            ' state.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch apEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim apEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            apEx.ErrorNumber = enuexceptionnumber.AU7x888009_Test_Error
            Trace.TraceError("Error : " & apEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw apEx

        End Try

        ' A score of 0 still returns Ready, because failing the exercise is a result and not an
        ' error.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' testcomplete de la classe
    ''' </summary>
    ''' <returns>Etat de préparation de la classe</returns>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' The container is closed only here, after Test has read the Flash variable, since the
        ' variable can only be read while the container is open.
        Try

            'Fermeture du container HTML
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch apEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim apEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            apEx.ErrorNumber = enuexceptionnumber.AU7x888009_TestComplete_Error
            Trace.TraceError("Error : " & apEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw apEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
