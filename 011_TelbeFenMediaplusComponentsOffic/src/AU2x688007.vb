' Runs an assessment unit shown in an HTML container, through the lifecycle phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit and Init build the same local HTML path,
' check that the file exists, create the container and load the file into it. Test then reads a
' value from the page to score the answer, and TestComplete closes the container. Every phase
' closes its trace before leaving, whether it returns or throws. Phase exceptions are rethrown
' unchanged if they are already WindowsApplicationException; any other error is wrapped with a
' phase-specific number and logged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x688007
    Inherits AssignedUnitModel
    ''' <summary>
    ''' One error number per lifecycle phase, set on the WindowsApplicationException that wraps an
    ''' unexpected error from that phase.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688007_PreInit_Error = 22493164
        AU2x688007_Init_Error = 22493357
        AU2x688007_InitComplete_Error = 22493166
        AU2x688007_PreTest_Error = 22493167
        AU2x688007_Test_Error = 22493168
        AU2x688007_TestComplete_Error = 22493169
    End Enum

    ''' <summary>
    ''' Tells the host that this unit is rendered as HTML.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member instead of overriding it, so code holding a base-typed
    ''' reference does not reach this accessor; both accessors use the pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        Dim ocCommonTools As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim strLocalHtmlFileName As String
            'REFTECHNIQUE214 Adaptation
            'déplacement de la m-éthode CombineUrl
            strLocalHtmlFileName = ocCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' If the file is missing or the check fails, the non-Ok state goes back to the caller
            ' as it is, and the container is never created.
            Dim ocPreInitReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(strLocalHtmlFileName, Resources)
            If ocPreInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ocPreInitReadyState
            End If
            ' Reached only when the file check returned Ok; Init and TestComplete later use the
            ' container created here.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
            ' A bare Throw keeps the original stack trace; the trace is closed first so every
            ' DebutTrace keeps its matching FinTrace.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim weErr As WindowsApplicationException
            weErr = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            weErr.ErrorNumber = enuexceptionnumber.AU2x688007_PreInit_Error
            Trace.TraceError("Error : " & weErr.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw weErr
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only after a successful setup does the base class produce the final state.
        Return MyBase.PreInit
    End Function
    Public Overrides Function Init() As ReadyState
        Dim ocCommonTools As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try handles errors, while the outer Finally releases the tools object on
            ' both the success path and the failure path.
            Try
                ' Points the container created in PreInit at the file that PreInit confirmed
                ' exists.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(ocCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                Dim weErr As WindowsApplicationException
                weErr = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                weErr.ErrorNumber = enuexceptionnumber.AU2x688007_Init_Error
                Trace.TraceError("Error : " & weErr.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw weErr
            End Try

        Finally
            ocCommonTools = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Clears the testSave flag held by the shared InitComplete component before testing
            ' starts.
            My.Component.InitComplete.testSave = False
        Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim weErr As WindowsApplicationException
            weErr = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            weErr.ErrorNumber = enuexceptionnumber.AU2x688007_InitComplete_Error
            Trace.TraceError("Error : " & weErr.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw weErr
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Does no work of its own beyond tracing; it returns whatever the base class gives.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim weErr As WindowsApplicationException
            weErr = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            weErr.ErrorNumber = enuexceptionnumber.AU2x688007_PreTest_Error
            Trace.TraceError("Error : " & weErr.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw weErr

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The caller's result reference is replaced with a fresh object, so any object passed
            ' in is discarded.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Asks the "flash" element of the page for its "Bravo" variable and uses the returned
            ' value as a condition. For example, True gives a Score of 100 and False gives 0.
            result.Score = If(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), 100, 0)
            ' Score can only be 0 or 100 here, so the Else branch is the 100 case and gets the
            ' congratulation message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim weErr As WindowsApplicationException
            weErr = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            weErr.ErrorNumber = enuexceptionnumber.AU2x688007_Test_Error
            Trace.TraceError("Error : " & weErr.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw weErr

        End Try
        ' Unlike the other phases, Test skips the base class and always reports Ok after scoring;
        ' a wrong answer shows up in result, not in the ready state.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container opened in PreInit, so it is expected to run after Test has read its
    ''' value.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Close HTML containers
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch weErr As WindowsApplicationException 'REFTECHNIQUE215 ajout throw
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim weErr As WindowsApplicationException
            weErr = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            weErr.ErrorNumber = enuexceptionnumber.AU2x688007_TestComplete_Error
            Trace.TraceError("Error : " & weErr.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw weErr
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
