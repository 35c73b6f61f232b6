' Runs an assigned unit that shows an HTML page in a shared container and scores it from a value
' the page exposes. The lifecycle methods share state through My.Component.ApplicationManager:
' PreInit creates the HTML container, Init points it at the page, Test reads from it, and
' TestComplete closes it, so that order is required. PreInit also runs the component's own
' initialisation and checks that the page file exists, returning a non-Ok state early if either
' fails. Every phase wraps unexpected exceptions in a WindowsApplicationException tagged with a
' phase-specific error number, and rethrows exceptions that are already of that type unchanged.
Imports System.Xml.serialization
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Class AU7x688009
    Inherits AssignedUnitModel

    Private userParameters As New UserParameters

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid
        End Get
    End Property

    '========================================================//

    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = MyBase.Paths
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Class Initializers"

    ''--> Définit les exceptions propres à la classe
    Private Enum enuexceptionnumber
        AU7x688009_PreInit_Error = 42506858
        AU7x688009_Init_Error = 42506859
        AU7x688009_InitComplete_Error = 42506860
        AU7x688009_PreTest_Error = 42506861
        AU7x688009_Test_Error = 42506862
        AU7x688009_TestComplete_Error = 42506863
    End Enum

#End Region

#Region "Class Properties"

#End Region

#Region "Class Init Methodes"

    ''' <summary>
    ''' Initialise les propriétés du composant
    ''' </summary>
    ''' <returns>Etat du composant</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim oTools As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Component initialisation runs first; any non-Ok state is returned as it is, and the
            ' HTML file check is skipped.
            Dim state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before each early return so that every DebutTrace is closed,
                ' whichever way the method exits.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The page URL is the animated-units base URI followed by the reference and file-name
            ' resources; Init builds the same URL, so changes to these keys must be made in both
            ' places.
            Dim htmlPath = oTools.CombineUrl(Paths.BaseAnimatedAusUri,
                        {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"),
                         My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")})

            state = My.Component.PreInit.IsHtmlFileExist(htmlPath)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The container is created only after both checks pass; Init, Test and TestComplete
            ' all use this container afterwards.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number; only other exception types are wrapped below.
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_PreInit_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when both checks returned Ok, so the base class's state becomes the final
        ' result.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialise l'unité affectée
    ''' </summary>
    ''' <returns>Etat du composant</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oTools As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Loads the page checked in PreInit into the container that PreInit created; calling
            ' Init without a successful PreInit leaves no container to load into.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oTools.CombineUrl(Paths.BaseAnimatedAusUri, {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_Init_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinAppEx
        Finally
            oTools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Appelé une fois que tous les composants sont initialisés
    ''' Permet de vérifier qu'aucun composant ne reste en erreur
    ''' </summary>
    ''' <returns>Etat du composant</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try is empty, so only the tracing and the base class's result take effect in this
        ' phase.
        Try
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_InitComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

#End Region

#Region "Class Test Methodes"

    ''' <summary>
    ''' Initialise le pré test
    ''' </summary>
    ''' <returns>Etat du composant</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try is empty as well: the phase only traces and defers to the base class.
        Try


        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_PreTest_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test de validation de l'unité affectée
    ''' </summary>
    ''' <returns>Etat du composant</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The caller's result is always replaced with a new instance, so any values it held
            ' before the call are discarded.
            result = New AssignedUnit.Result

            ' The container's "flash" member is asked for its "Bravo" variable and the value is
            ' passed through CBool. For example, a returned "true" gives a Score of 100 and
            ' "false" gives 0. A value that CBool cannot convert raises an exception, which is
            ' reported as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)

            ' The message is chosen only from the score: a score of 0 gets the response text, and
            ' 100 gets the well-done text.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_Test_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The state is Ok whether the score is 0 or 100; the outcome of the test is carried only
        ' by result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Class TestComplete Methodes"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened, which ends its use by this unit.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinAppEx.ErrorNumber = enuexceptionnumber.AU7x688009_TestComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base result is returned only after the container has closed without throwing.
        Return MyBase.TestComplete

    End Function


#End Region

End Class
