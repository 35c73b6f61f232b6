' Runs one HTML-hosted unit through its lifecycle phases. PreInit checks the base resources,
' builds the URL of the HTML container file, confirms that the file exists and then calls
' InitHtmlContainer with the resource title. Init points the container at that same URL. Test
' reads the "Bravo" variable from the hosted "flash" member and turns it into a score and message,
' and TestComplete closes the container. Every phase traces its start and end and rethrows
' WindowsApplicationException unchanged. Any other exception is wrapped with a phase-specific
' ErrorNumber and logged through Trace.TraceError.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU7x688004
    Inherits AssignedUnitModel

#Region "Private Propertyes"
    Private userParameters As New Tools.UserParameters
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' These are the error numbers set on wrapped exceptions, one per lifecycle phase. The values
    ''' run consecutively from 42506827 to 42506832, so a logged number identifies which phase
    ''' failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x688004_PreInit_Error = 42506827
        AU7x688004_Init_Error = 42506828
        AU7x688004_InitComplete_Error = 42506829
        AU7x688004_PreTest_Error = 42506830
        AU7x688004_Test_Error = 42506831
        AU7x688004_TestComplete_Error = 42506832
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Reports this unit as HTML-based to callers that branch on the unit type.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Re-declares the base Paths as Protected. Both accessors pass straight through to
    ''' MyBase.Paths, so this class and the base share one stored value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property
#End Region

#Region "Constructors"
#End Region

#Region "Methods"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim common As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Base resource initialisation runs first. A non-Ok state is returned to the caller as
            ' it is, skipping the file check and MyBase.PreInit.
            Dim status As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            Dim urlHtml As String
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return status
            ' Joins BaseAnimatedAusUri with the reference folder and the container file name, both
            ' read from resource strings. Init rebuilds the identical URL, so a change to either
            ' key or the join must be made in both places.
            urlHtml = common.CombineUrl(Paths.BaseAnimatedAusUri, {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")})
            ' If the HTML file is missing, that non-Ok status is returned after the end trace, and
            ' MyBase.PreInit is not called.
            status = My.Component.PreInit.IsHtmlFileExist(urlHtml)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return status
            End If
            ' This is reached only when both the resource status and the file check are Ok.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_PreInit_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw nex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result becomes the return value only when every earlier step succeeded
        ' without returning or throwing.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim common As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Sets the content of the container opened during PreInit to the URL whose existence
            ' PreInit checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(Me.Paths.BaseAnimatedAusUri, {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_Init_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw nex
        Finally
            common = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Init's own work finishes before the base Init runs, and the base result is returned.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' This phase adds no work of its own. It traces, keeps the uniform error wrapping and
        ' returns the base InitComplete result.
        Try

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_InitComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw nex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' As in InitComplete, the Try block is empty, so the outcome is whatever MyBase.PreTest
        ' returns.
        Try

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_PreTest_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw nex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The ByRef result is replaced with a new object on each call, so an object the caller
            ' passed in is not modified.
            result = New AssignedUnit.Result
            ' The value returned by GetVariable("Bravo") on the "flash" element goes through
            ' CBool. For example, "true" gives a score of 100 and "false" gives 0. A value CBool
            ' cannot convert raises an exception that lands in the general catch and is reported
            ' with Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The message follows the score: 0 selects the response text and 100 selects the
            ' well-done text.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_Test_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw nex
        End Try

        ' The end trace for this phase carries an extra "Ok" argument, unlike the other phases.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly instead of calling MyBase.Test, because the outcome is carried in
        ' result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened. This is the last phase in the unit that
            ' touches it.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuexceptionnumber.AU7x688004_TestComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw nex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after the container has closed without an
        ' exception.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
