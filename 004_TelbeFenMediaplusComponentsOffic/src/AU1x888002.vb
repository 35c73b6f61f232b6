' Puts a single HTML assigned unit through the host's phase sequence. Each overridden phase does
' its own work and then defers to the base model. Resources are loaded and the page's existence is
' checked before the HTML container is created in PreInit. Init then loads that page into the
' container, Test derives a score and message from a value the page exposes, and TestComplete
' closes the container. All of these steps go through the container held by
' My.Component.ApplicationManager, so they depend on running in this order. Unexpected errors in
' PreInit, Init, Test and TestComplete are rewrapped with a number specific to the phase.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Common.Exceptions
Imports System.Diagnostics
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Friend Class AU1x888002
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Shared helper for the URL built in PreInit; Init creates a separate local helper for the
    ''' same URL.
    ''' </summary>
    Dim common As TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common

#Region "EnuExceptionNumber"
    ''' <summary>
    ''' Numbers given to wrapped exceptions, one per phase, consecutive from 74685732 to 74685737.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU1x888002_preinit_error = 74685732
        AU1x888002_init_error = 74685733
        AU1x888002_initcomplete_error = 74685734
        AU1x888002_pretest_error = 74685735
        AU1x888002_test_error = 74685736
        AU1x888002_testcomplete_error = 74685737
    End Enum
#End Region

    Public Sub New()
        common = New Tools.Common
    End Sub

#Region "Déclaration des envrionnements de l'UA"
    ''' <summary>
    ''' Returns the Html unit kind whatever the unit's state.
    ''' </summary>
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Type = enuAuType.Html
        End Get
    End Property
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Shadows the base Paths member while storing into the base pioPaths field, so this property
    ''' and the base stay in step.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Paths = MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Pré initialisation de la classe
    ''' Charge le fichier de resources qui contient les libéllés ainsi que les chemins et les nom de fichiers
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Starts the PreInit trace that the FinTrace calls below close on the success and error
        ' exits.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim lReadyState As AssignedUnit.ReadyState
        Try
            'Chargement du fichier de resources
            lReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' A failed resource load is returned as is, and nothing after it runs, because the URL
            ' parts and the title read later come from those resources.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            'On vérifie si le fichier html existe
            lReadyState = My.Component.PreInit.IsHtmlFileExist(common.CombineUrl(Me.Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            ' When the page is not found, its non-Ok state is returned and the container is never
            ' created.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return lReadyState
            End If

            'Initialisation du conteneur de la page html
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)


        Catch ex As WindowsApplicationException
            ' Exceptions of this type pass through unchanged, keeping the error number they
            ' already carry.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Other exceptions become the inner exception of a new one that carries the preinit
            ' number and is logged through Trace before being thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuexceptionnumber.AU1x888002_preinit_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after both checks return Ok; whatever the base returns is passed to the
        ' caller.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Initialisation des envrionnement de l'UA
        Dim lComponentCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Sets the content of the container that PreInit created, so this fails unless PreInit
            ' completed.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(lComponentCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuexceptionnumber.AU1x888002_init_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Clears the local helper whether the path was set or an exception left the method.
            lComponentCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' initcomplete de la classe
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Initialisation des environnement de l'UA
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Tracing only; the returned state comes from the base model.
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Pretest de l'UA
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'Test de l'animation
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Attribution d'un note à l'UA. Cette note sera utilisée dans le contrôleur sessions et donc dans l'outil auteur.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The value fetched from the page is used as a Boolean to choose the score: True
            ' yields 100 and False yields 0, so no partial score is possible.
            result.Score = If(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), 100, 0)
            ' Score 0 selects the Html_Response_A_AnimComp message, while score 100 selects the
            ' Html_WellDone_AnimComp message.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuexceptionnumber.AU1x888002_test_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        End Try
        ' Only a scoring pass with no exception writes the Ok marker to the trace.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Retour normal
        'Par un retour normal, on indique à la classe principale que l'UA a été lancée correctement.
        'L'affichage de la classe principale oblige à passer à l'UA suivante.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete de la classe
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Ends the page display by closing the container opened in PreInit; errors get the
            ' testcomplete number.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuexceptionnumber.AU1x888002_testcomplete_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
