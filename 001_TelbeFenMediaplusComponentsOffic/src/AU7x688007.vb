' Runs an HTML-type assigned unit that shows a page in an HTML container and scores the learner
' from a value read out of that page. PreInit loads resources, checks that the page file exists
' and opens the container. Init points the container at that page, Test reads the "Bravo" variable
' to score the unit, and TestComplete closes the container. Every phase pairs DebutTrace with
' FinTrace, passes a WindowsApplicationException on unchanged, and wraps any other exception in
' one carrying that phase's error number.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base


Imports TelbeFen.Common.Exceptions

Friend Class AU7x688007
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so a logged failure shows
    ''' which phase broke.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU7x688007_PreInit_Error = 42506845
        AU7x688007_Init_Error = 42506846
        AU7x688007_InitComplete_Error = 42506847
        AU7x688007_PreTest_Error = 42506848
        AU7x688007_Test_Error = 42506850
        AU7x688007_TestComplete_Error = 42506851
    End Enum

    Private userParameters As UserParameters = New UserParameters()
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base Paths typed as Component.Paths so BaseAnimatedAusUri can be read; the
    ''' cast throws InvalidCastException if the base holds another type, and the setter writes the
    ''' base storage so both views share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "methods"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common

        'Start Tracing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'Initialisation des ressources
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readyState
            End If

            ' The page URL is the base URI, the component reference and the container file name,
            ' all read from resources; Init rebuilds the same three parts, so both must change
            ' together.
            Dim htmlPath As String = tools.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))

            'Vérification de l'existence de fichier html
            readyState = My.Component.PreInit.IsHtmlFileExist(htmlPath)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' The container is created only after the file check passes; Init and Test later use
            ' HtmlContainer and depend on this step having run.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch exp As Exception
            Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exp)
            fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw fatalException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check passed, so base PreInit runs last on the success path.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim tools As New AssignedUnits.Tools.Common

        'Start Tracing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

            ' The inner Try does the wrapping while the outer Finally clears tools on both the
            ' success and the failure path.
            Try
                ' If PreInit did not create the container, HtmlContainer is Nothing here and the
                ' resulting exception is wrapped with the Init error number.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(tools.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

            Catch exp As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch exp As Exception
                Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
                fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw fatalException
            End Try
        Finally
            tools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Start Tracing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' No work of its own yet, so the phase only traces and defers to base InitComplete; the
        ' catch blocks keep the same wrapping shape as the other phases.
        Try

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw fatalException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Start Tracing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Like InitComplete, this phase only traces and delegates to base PreTest.
        Try

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exp)
            fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw fatalException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Result is a ByRef output, so a fresh object is handed back to the caller on each
            ' call.
            result = New Interfaces.AssignedUnit.Result()
            ' Calls GetVariable("Bravo") on the element named "flash" and converts the reply with
            ' CBool: a reply of "true" gives 100, while "false" or Nothing gives 0. A reply CBool
            ' cannot convert throws and is wrapped as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message follows the score: 0 gets the answer text and 100 gets the well-done
            ' text, both read from the base resource strings.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exp)
            fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw fatalException
        End Try

        ' This FinTrace passes an extra "Ok" argument that the other phases do not pass.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test returns its own OK state instead of calling base Test; the outcome travels in
        ' result, not in the ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Start Tracing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Closes the container opened in PreInit, so this must come after Test, which reads
            ' its value from that container.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch exp As Exception
            Dim fatalException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exp)
            fatalException.ErrorNumber = enuExceptionNumber.AU7x688007_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & fatalException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw fatalException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Base TestComplete runs only after the container closed without error.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
