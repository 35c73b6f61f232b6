' Runs one HTML-based assigned unit through the lifecycle hooks inherited from AssignedUnitModel.
' PreInit builds the URL of the HTML container page under the animated-units base URI, checks that
' the page exists and asks ApplicationManager to set up the container. Init points that container
' at the same URL, InitComplete resets a shared save flag, Test scores the learner by reading a
' variable from the loaded page, and TestComplete closes the container. Every hook traces its
' entry and exit and rethrows failures as WindowsApplicationException tagged with a phase-specific
' number from enuexceptionnumber.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU2x688006
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per lifecycle hook, with consecutive values so
    ''' a logged number shows which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688006_PreInit_Error = &H15737E6
        AU2x688006_Init_Error = &H15737E7
        AU2x688006_InitComplete_Error = &H15737E8
        AU2x688006_PreTest_Error = &H15737E9
        AU2x688006_Test_Error = &H15737EA
        AU2x688006_TestComplete_Error = &H15737EB
    End Enum
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' The local is never assigned, so this returns the default System.Guid value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base pioPaths typed as Component.Paths so BaseAnimatedAusUri can be read;
    ''' DirectCast throws InvalidCastException if the base holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Init/End"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Declaration
        Dim objCommon As New Tools.Common
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim oReadyState As AssignedUnit.ReadyState
        Dim contentPath As String
        Try
            ' The URL is the base URI joined with the reference and file-name resource strings;
            ' Init rebuilds the identical URL, so a change here must be mirrored there.
            contentPath = objCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), MyBase.Resources.GetStringValue("HtmlContainer_FileName")})
            oReadyState = My.Component.PreInit.IsHtmlFileExist(contentPath, Resources)
            ' Any non-Ok state is returned as is, before the container is set up and without
            ' running the base PreInit.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' Reached only when the content file was found; the container is titled from the
            ' unit's resources.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch errWindowsApplication As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_PreInit_Error
            Trace.TraceError("Error : " & errWindowsApplication.ToString())
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw errWindowsApplication
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only once the file check and container setup have both
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Declaration
        Dim objCommon As New Tools.Common
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' The inner Try does the wrapping, while the outer Finally releases the helper on both
            ' the success and the failure path.
            Try

                ' Loads the same page that PreInit checked into the container that PreInit set up.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), MyBase.Resources.GetStringValue("HtmlContainer_FileName")}))

            Catch errWindowsApplication As WindowsApplicationException
                Call Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_Init_Error
                Trace.TraceError("Error : " & errWindowsApplication.ToString())
                Call Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw errWindowsApplication
            End Try
        Finally
            objCommon = Nothing
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Clears the shared testSave flag before the base InitComplete runs.
            My.Component.InitComplete.testSave = False
        Catch errWindowsApplication As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_InitComplete_Error
            Trace.TraceError("Error : " & errWindowsApplication.ToString())
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw errWindowsApplication
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest/Test/EndTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' The Try block is empty, so this hook adds only tracing and defers to the base PreTest.
        Try
        Catch errWindowsApplication As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_PreTest_Error
            Trace.TraceError("Error : " & errWindowsApplication.ToString())
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw errWindowsApplication
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' A new Result always replaces whatever the caller passed by reference.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' Asks the page element "flash" for its "Bravo" variable and converts the reply with
            ' CBool: a reply of "true" gives a score of 100, while "false" or Nothing gives 0. A
            ' reply CBool cannot convert throws and is wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Scoring is all-or-nothing, so the message is chosen from exactly two resource
            ' strings.
            If result.Score = 0 Then
                result.Message = MyBase.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = MyBase.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch errWindowsApplication As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_Test_Error
            Trace.TraceError("Error : " & errWindowsApplication.ToString())
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw errWindowsApplication
        End Try
        ' Unlike the other hooks, Test ends by returning an Ok state itself rather than calling
        ' the base Test.
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Closes the container that PreInit set up, before the base TestComplete runs.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch errWindowsApplication As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim errWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            errWindowsApplication.ErrorNumber = enuexceptionnumber.AU2x688006_TestComplete_Error
            Trace.TraceError("Error : " & errWindowsApplication.ToString())
            Call Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw errWindowsApplication
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
